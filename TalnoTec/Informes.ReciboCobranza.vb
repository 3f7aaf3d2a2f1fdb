' Builds the data for a printed collection receipt from one COBRANZAS code. impRecibo2 clears the
' shared ds, reads the XML at direccion into it, and runs one query that returns one line for each
' payment made under the code. Each line becomes a "Detalle" row, and the last line also yields
' the single "Cabecera" row with the total in words. The method then pads the detail to 13 rows
' and writes the invoices that the receipt settles onto those same rows. The members ds, sql, cmd,
' da, row, row1 and sqlc are shared by both queries, and textomes supplies the month names for the
' date line.
Imports System.Data.SqlClient
Imports BD
Imports TicketCS.TicketFormat
Imports System.Drawing.Printing
Imports System.Drawing
Imports Funcion
Partial Public Class Informes


#Region "Recibos de cobranza"

    ''' <summary>
    ''' Returns the shared ds, not a copy, so the next call clears what an earlier caller received;
    ''' on an exception the partly filled ds is still returned.
    ''' </summary>
    Public Function impRecibo2(ByVal codCobranza As Long) As DataSet

        ' ds is shared and ReadXml below adds to it, so clearing first keeps rows from a previous
        ' receipt out of this one.
        ds.Clear()

        sql = ""

        ' Three UNION ALL branches split payments by form code. 'EFE' rows carry IMPORTECOBRO as
        ' MONTO. 'CHE' rows give one line per CHEQUERECIBIDO row, with bank, due date and cheque
        ' amount. Every other form gets MONTO 0 and a LEFT JOIN to DEFINIDOS, which can repeat the
        ' line once per DEFINIDOS row; the loop then splits the amount. Dates come back as
        ' dd/mm/yyyy text (style 103).
        sql = "SELECT C.CODCOBRANZA, C.CODMONEDA, MM.NUMMONEDA, C.MONEDARECIBO, M.DESMONEDA ,C.CODFORCOBRO, " & vbCrLf & _
                " RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(C.NUMCOMPROBANTE) AS NUMERO, " & vbCrLf & _
                " RTRIM(U.DESUSUARIO) AS USUARIO, " & _
                " CONVERT(VARCHAR(10), C.FECHACOBRO, 103) AS FECHACOBRO, " & vbCrLf & _
                " cl.codcliente as CODCLIENTE, LTRIM(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE," & vbCrLf & _
                " RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, " & _
                " RTRIM(CL.RUC) AS RUC, RTRIM(CL.NUMCEDULA) AS NUMCEDULA,  " & vbCrLf & _
                " CL.DIRECCION, C.IMPORTERECIBO, " & _
                " RTRIM(TF.DESFORCOBRO) AS DESFORCOBRO, C.IMPORTECOBRO, " & vbCrLf & _
                " RTRIM(TF.DESFORCOBRO) AS CHEQUE, '' AS BANCO, '' AS VENCIMIENTO,  " & _
                " C.IMPORTECOBRO AS MONTO, 0 AS VALORBILLETE  " & vbCrLf & _
                " FROM COBRANZAS C " & vbCrLf & _
                " INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = C.CODCOMPROBANTE " & vbCrLf & _
                " INNER JOIN CLIENTES CL ON CL.CODCLIENTE = C.CODCLIENTE  " & vbCrLf & _
                " INNER JOIN USUARIO U ON U.CODUSUARIO = C.CODUSUARIO AND U.CODEMPRESA = C.CODEMPRESA " & vbCrLf & _
                " INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = C.CODFORCOBRO " & vbCrLf & _
                " INNER JOIN MONEDA M ON C.MONEDARECIBO = M.CODMONEDA " & vbCrLf & _
                " INNER JOIN MONEDA MM ON C.CODMONEDA = MM.CODMONEDA " & vbCrLf & _
                " WHERE TF.NUMFORCOBRO = 'EFE' AND C.CODCOBRANZA = " & CStr(codCobranza) & vbCrLf & _
                " UNION ALL " & vbCrLf & _
                " SELECT C.CODCOBRANZA, C.CODMONEDA, MM.NUMMONEDA, C.MONEDARECIBO, M.DESMONEDA, C.CODFORCOBRO, " & vbCrLf & _
                " RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(C.NUMCOMPROBANTE) AS NUMERO, " & vbCrLf & _
                " RTRIM(U.DESUSUARIO) AS USUARIO, " & vbCrLf & _
                " CONVERT(VARCHAR(10), C.FECHACOBRO, 103) AS FECHACOBRO, " & vbCrLf & _
                " cl.codcliente as CODCLIENTE, LTRIM(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE, RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, " & vbCrLf & _
                " RTRIM(CL.RUC) AS RUC, RTRIM(CL.NUMCEDULA) AS NUMCEDULA, " & vbCrLf & _
                " CL.DIRECCION, C.IMPORTERECIBO, " & vbCrLf & _
                " RTRIM(TF.DESFORCOBRO) AS DESFORCOBRO, C.IMPORTECOBRO, " & vbCrLf & _
                " UPPER(RTRIM(D.DESDEFINIDO)) AS CHEQUE, RTRIM(TF.DESFORCOBRO) AS BANCO, '' AS VENCIMIENTO, " & vbCrLf & _
                " 00 AS MONTO, 0 AS VALORBILLETE " & vbCrLf & _
                " FROM COBRANZAS C " & vbCrLf & _
                " INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = C.CODCOMPROBANTE " & vbCrLf & _
                " INNER JOIN CLIENTES CL ON CL.CODCLIENTE = C.CODCLIENTE " & vbCrLf & _
                " INNER JOIN USUARIO U ON U.CODUSUARIO = C.CODUSUARIO AND U.CODEMPRESA = C.CODEMPRESA " & vbCrLf & _
                " INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = C.CODFORCOBRO " & vbCrLf & _
                " LEFT OUTER JOIN DEFINIDOS D ON D.CODCOBRANZA = C.CODCOBRANZA AND D.CODFORCOBRO = C.CODFORCOBRO AND D.CODMONEDA = C.CODMONEDA " & vbCrLf & _
                " INNER JOIN MONEDA M ON C.MONEDARECIBO = M.CODMONEDA " & vbCrLf & _
                " INNER JOIN MONEDA MM ON C.CODMONEDA = MM.CODMONEDA" & vbCrLf & _
                " WHERE TF.NUMFORCOBRO NOT IN ('EFE', 'CHE') AND C.CODCOBRANZA = " & CStr(codCobranza) & vbCrLf & _
                " UNION ALL " & vbCrLf & _
                " SELECT C.CODCOBRANZA, C.CODMONEDA, MM.NUMMONEDA, C.MONEDARECIBO, M.DESMONEDA, C.CODFORCOBRO, " & vbCrLf & _
                " RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(C.NUMCOMPROBANTE) AS NUMERO, " & vbCrLf & _
                " RTRIM(U.DESUSUARIO) AS USUARIO, " & vbCrLf & _
                " CONVERT(VARCHAR(10), C.FECHACOBRO, 103) AS FECHACOBRO, " & vbCrLf & _
                " cl.codcliente as CODCLIENTE, LTRIM(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE, RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, " & vbCrLf & _
                " RTRIM(CL.RUC) AS RUC, RTRIM(CL.NUMCEDULA) AS NUMCEDULA, " & vbCrLf & _
                " CL.DIRECCION, C.IMPORTERECIBO, " & vbCrLf & _
                " RTRIM(TF.DESFORCOBRO) AS DESFORCOBRO, C.IMPORTECOBRO, " & vbCrLf & _
                " RTRIM(CR.NUMCHEQUE) AS CHEQUE, RTRIM(B.DESBANCO) AS BANCO, CONVERT(VARCHAR(10), CR.FECHAVCTO, 103) AS VENCIMIENTO, " & vbCrLf & _
                " CR.IMPORTE AS MONTO, 0 AS VALORBILLETE " & vbCrLf & _
                " FROM COBRANZAS C " & vbCrLf & _
                " INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = C.CODCOMPROBANTE " & vbCrLf & _
                " INNER JOIN CLIENTES CL ON CL.CODCLIENTE = C.CODCLIENTE " & vbCrLf & _
                " INNER JOIN USUARIO U ON U.CODUSUARIO = C.CODUSUARIO AND U.CODEMPRESA = C.CODEMPRESA " & vbCrLf & _
                " INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = C.CODFORCOBRO " & vbCrLf & _
                " INNER JOIN CHEQUERECIBIDO CR ON CR.CODCOBRANZA = C.CODCOBRANZA AND CR.COB_CODMONEDA = C.CODMONEDA " & vbCrLf & _
                " AND CR.CODFORCOBRO = C.CODFORCOBRO " & vbCrLf & _
                " INNER JOIN BANCO B ON B.CODBANCO = CR.CODBANCO " & vbCrLf & _
                " INNER JOIN MONEDA M ON C.MONEDARECIBO = M.CODMONEDA " & vbCrLf & _
                " INNER JOIN MONEDA MM ON C.CODMONEDA = MM.CODMONEDA" & vbCrLf & _
                " WHERE TF.NUMFORCOBRO = 'CHE' AND C.CODCOBRANZA = " & CStr(codCobranza) & vbCrLf & _
                " ORDER BY DESFORCOBRO, VALORBILLETE DESC, CHEQUE, BANCO, VENCIMIENTO "

        Try
            ds.ReadXml(direccion)
            ser.Leer()
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql

            Dim dt As New DataTable("RECIBO")
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)

            Dim nume, i As Integer
            Dim fecha As Date
            Dim moneda, codFormaCobro As String
            Dim cantDefinidos As Decimal

            ' One Detalle row per query line, in the ORDER BY sequence: form description, then
            ' cheque, bank and due date.
            For i = 0 To dt.Rows.Count - 1
                row = ds.Tables("Detalle").NewRow
                row("Campo1") = 1
                row("Campo2") = dt.Rows(i).Item("NUMERO")
                ' The company RUC is fetched again for every line, although empCodigo does not
                ' change inside the loop.
                row("Campo16") = funcion.ConsultarDato("select isnull(RUCCONTRIBUYENTE, '') as RUC from EMPRESA where CODEMPRESA = " & empCodigo)
                row("Campo10") = "(OP: " & dt.Rows(i).Item("USUARIO") & ")"

                fecha = dt.Rows(i).Item("FECHACOBRO")
                ' A date with day 7 and month 9 becomes "7 DE SETIEMBRE DE" followed by the year;
                ' textomes supplies the month name and ToUpper capitalizes it.
                row("Campo5") = fecha.Day & " DE " & textomes(fecha.Month).ToUpper & " DE " & fecha.Year
                row("Campo6") = dt.Rows(i).Item("CLIENTE") & " ( " & dt.Rows(i).Item("NUMCLIENTE") & " )"
                ' RUC is trimmed in SQL, so a client with a blank RUC shows the cédula number
                ' instead.
                If dt.Rows(i).Item("RUC") = "" Then
                    row("Campo7") = dt.Rows(i).Item("NUMCEDULA")
                Else
                    row("Campo7") = dt.Rows(i).Item("RUC")
                End If

                ' moneda is overwritten on each pass; only the last line's value reaches the
                ' Cabecera amount in words.
                moneda = dt.Rows(i).Item("DESMONEDA")
                codFormaCobro = dt.Rows(i).Item("CODFORCOBRO")

                ' For form code "12", the row shows the number of the latest receipt (by FECGRA)
                ' for the same client on the same collection date with CODFORCOBRO 2. The other
                ' payment columns are set to that number and blanks.
                If codFormaCobro = "12" Then
                    row("Campo11") = "CHE_ANTERIOR"
                    row("Campo12") = "Recibo " & funcion.ConsultarDato("select top(1) isnull(numcomprobante, '') " & _
                                " as nroRecibo from cobranzas where CODFORCOBRO = 2 and CODCLIENTE = " & _
                                dt.Rows(i).Item("CODCLIENTE") & " and FECHACOBRO = CONVERT(DATETIME, '" & _
                                dt.Rows(i).Item("FECHACOBRO") & "', 103) order by FECGRA desc")
                    row("Campo13") = ""
                Else
                    row("Campo11") = dt.Rows(i).Item("CHEQUE")
                    row("Campo12") = dt.Rows(i).Item("BANCO")
                    row("Campo13") = dt.Rows(i).Item("VENCIMIENTO")

                End If

                ' Cash and cheque lines already carry a positive MONTO. The other forms arrive
                ' with 0, so their IMPORTECOBRO is divided evenly among the DEFINIDOS lines the
                ' query produced. For example, 300000 with 3 DEFINIDOS rows gives 100000 on each
                ' line.
                If CDec(dt.Rows(i).Item("MONTO")) > 0 Then
                    row("Numero8") = dt.Rows(i).Item("MONTO")
                Else
                    ' The arguments form a COUNT(*) over DEFINIDOS, filtered by this line's
                    ' cobranza, currency and form. CDec turns the result into the divisor, and a
                    ' non-numeric result throws into the Catch.
                    cantDefinidos = CDec(funcion.Descripcion_Tabla _
                            ("''), COUNT(*", "DEFINIDOS", "CODCOBRANZA = " & dt.Rows(i).Item("CODCOBRANZA") & _
                            " AND CODMONEDA = " & dt.Rows(i).Item("CODMONEDA") & " AND CODFORCOBRO = " & _
                            dt.Rows(i).Item("CODFORCOBRO") & "  --", "", empCodigo))
                    ' With no DEFINIDOS rows, Numero8 is left unset rather than dividing by zero.
                    If cantDefinidos > 0 Then
                        row("Numero8") = dt.Rows(i).Item("IMPORTECOBRO") / cantDefinidos
                    End If
                End If

                row("Campo20") = dt.Rows(i).Item("NUMMONEDA")

                ds.Tables("Detalle").Rows.Add(row)


                ' The header is added once, after the last line. If the query returns no lines, no
                ' Cabecera row is created.
                If i = dt.Rows.Count - 1 Then
                    row1 = ds.Tables("Cabecera").NewRow
                    ' The total is written as the currency description, then the amount in words,
                    ' then a ".------" tail.
                    row1("Campo9") = moneda.Trim & " " & Global.Funcion.Funcion.NumeroaLetras2(CDec(dt.Rows(i).Item("IMPORTERECIBO"))) & ".------"
                    row1("Numero9") = dt.Rows(i).Item("IMPORTERECIBO")
                    ds.Tables("Cabecera").Rows.Add(row1)
                End If
            Next

            ' The receipt layout holds 13 detail rows. For example, 4 payment lines get 9 blank
            ' rows; with 13 or more lines nume is zero or negative and the loop is skipped.
            nume = 13 - dt.Rows.Count
            For i = 1 To nume
                row = ds.Tables("Detalle").NewRow
                row("Campo1") = 1
                row("Campo11") = ""
                row("Campo12") = ""
                row("Campo13") = ""
                ds.Tables("Detalle").Rows.Add(row)
            Next

            ' cmd is still bound to sqlc from the first query, so only the text changes. The query
            ' lists the invoices (FACTURAAFECTADA) that this cobranza applies to, oldest sale
            ' first.
            sql = " SELECT CONVERT(VARCHAR(10), V.FECHAVENTA, 103) AS FECHAVENTA, " & vbCrLf & _
                    " RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, V.NUMVENTA AS NUMERO, " & vbCrLf & _
                    " FA.IMPORTE AS IMPORTE, M.NUMMONEDA AS NUMMONEDA " & vbCrLf & _
                    " FROM VENTAS V " & vbCrLf & _
                    " INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = V.CODCOMPROBANTE " & vbCrLf & _
                    " INNER JOIN FACTURAAFECTADA FA ON FA.CODVENTA = V.CODVENTA " & vbCrLf & _
                    " INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                    " WHERE CODCOBRANZA = " & codCobranza & " " & vbCrLf & _
                    " ORDER BY CAST(V.FECHAVENTA AS DATETIME), NUMCOMPROBANTE, NUMERO"

            cmd.CommandText = sql

            Dim dt1 As New DataTable("VENTA")
            da = New SqlDataAdapter(cmd)
            da.Fill(dt1)

            ' With no invoices, the first detail row records a payment on account and the sum of
            ' IMPORTECOBRO over all rows of this cobranza, formatted by Ponerpuntos. Rows(0)
            ' exists because the padding leaves at least 13 rows.
            If dt1.Rows.Count = 0 Then
                row = ds.Tables("Detalle").Rows(0)
                row("Campo14") = "A cuenta"
                row("Campo15") = "proxima compra"
                row("Numero7") = funcion.Ponerpuntos(funcion.ConsultarDato _
                    ("select isnull(cast(sum(importecobro)as numeric),0) as Total from cobranzas where codcobranza = " & codCobranza & " "))
                If CDec(row("Numero7")) > 0 Then
                    row("Numero7") = funcion.Ponerpuntos(funcion.ConsultarDato _
                        ("select isnull(cast(sum(importecobro)as numeric),0) as Total from cobranzas where codcobranza = " & codCobranza & " "))
                End If
            Else
                ' Invoices are written onto the detail rows already created, one per row. They
                ' share rows with the payment lines; an invoice past the last row gets a blank one.
                For i = 0 To dt1.Rows.Count - 1
                    ' Invoice i reuses detail row i. Only when i runs past the existing rows is a
                    ' blank row appended, so Rows(i) below always exists.
                    If i = ds.Tables("Detalle").Rows.Count Then
                        row = ds.Tables("Detalle").NewRow
                        row("Campo1") = 1
                        row("Campo11") = ""
                        row("Campo12") = ""
                        row("Campo13") = ""
                        ds.Tables("Detalle").Rows.Add(row)
                    End If
                    row = ds.Tables("Detalle").Rows(i)
                    ' Invoice date, number, amount and currency go in their own columns, so they
                    ' do not overwrite the payment columns on the same row.
                    row("Campo14") = dt1.Rows(i).Item("FECHAVENTA")
                    row("Campo15") = dt1.Rows(i).Item("NUMERO")
                    row("Numero7") = dt1.Rows(i).Item("IMPORTE")
                    row("Campo3") = dt1.Rows(i).Item("NUMMONEDA")
                Next
            End If


        Catch ex As Exception
            ' Errors are shown to the user rather than raised, and the caller gets whatever was
            ' filled before the failure.
            MsgBox(ex.ToString)
        Finally
            ' Runs on success and on error, so the connection opened by ser.Abrir is handed back
            ' either way.
            ser.Cerrar(sqlc)

        End Try

        Return ds

    End Function

    ''' <summary>
    ''' Maps 1–12 to Spanish month names. Index 0 is never set and returns Nothing, and any value
    ''' outside 0–12 throws IndexOutOfRangeException. mes is passed ByRef but never changed.
    ''' </summary>
    Function textomes(ByRef mes As Integer) As String

        Dim meses(12) As String

        meses(1) = "Enero"
        meses(2) = "Febrero"
        meses(3) = "Marzo"
        meses(4) = "Abril"
        meses(5) = "Mayo"
        meses(6) = "Junio"
        meses(7) = "Julio"
        meses(8) = "Agosto"
        meses(9) = "Setiembre"
        meses(10) = "Octubre"
        meses(11) = "Noviembre"
        meses(12) = "Diciembre"

        Return meses(mes)


    End Function

#End Region



End Class
