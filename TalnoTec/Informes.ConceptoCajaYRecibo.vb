Imports System.Data.SqlClient
Imports TxtMoneda.Moneda
Imports Funcion.Funcion
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Windows.Forms
Imports BD
Partial Public Class Informes

#Region "Atributo"

#End Region

#Region "Cierre de Caja"

    ''' <summary>
    ''' Builds the cash-closing totals per cash box, shift, concept and currency into the Detalle
    ''' table of ds, plus one Cabecera row describing the filters. condicionesIngreso,
    ''' condicionesEgreso and CONDICIONAPERTURA are pasted into the WHERE clauses as raw SQL after
    ''' an existing condition, so each must be empty or start with AND. Income-side rows (MOVIMIENTO
    ''' 1) fill Numero1 and Numero2, and expense rows (MOVIMIENTO 2) fill Numero3 and Numero4, so a
    ''' report can total each side separately.
    ''' </summary>
    Public Function infRangoTotalConceptoCaja(ByVal desdeCaja As String, _
                                              ByVal hastaCaja As String, _
                                              ByVal desdeFecha As String, _
                                              ByVal hastaFecha As String, _
                                              ByVal codMoneda As Long, _
                                              ByVal moneda As String, _
                                              ByVal cotizacion As String, _
                                              ByVal canDecimales As Integer, _
                                              ByVal tipo As Integer, _
                                              ByVal condicionesIngreso As String, _
                                              ByVal condicionesEgreso As String, _
                                              ByVal NumTurnoDesde As String, _
                                              ByVal NumturnoHasta As String, _
                                              ByVal desturno1 As String, _
                                              ByVal desturno2 As String, _
                                              ByVal NUMAPERTURA As String, _
                                              ByVal CONDICIONAPERTURA As String) As DataSet

        ' ds is the class-level DataSet that impRecibo and infControlCargaMovimientosCaja also
        ' clear and refill, so rows from any earlier report are dropped here before the XML at
        ' direccion is read back in.
        ds.Clear()
        sql = ""

        ' Four SELECTs are joined by UNION ALL. The first is manual incomes (TIPOINGRESO 1) and
        ' the second is expenses, both described through TIPOEGRESO. The third is invoice
        ' collections (TIPOINGRESO 0) split by form of payment through CAJAFORMACOBRO. The fourth
        ' is the change handed back on those collections, negated. Each part groups by box, shift,
        ' concept and currency, and IMPORTEINFORME multiplies by the stored COTIZACION1 to reach a
        ' common base. Example: a sale paid with 100000 and given 20000 change yields a +100000
        ' collection row and a -20000 change row. The final ORDER BY sorts the whole union by box
        ' and shift, with incomes before expenses.
        sql = "/*INGRESOS*/ SELECT MAX(1) AS MOVIMIENTO, MAX(CONVERT(VARCHAR(10), CI.FECINGRESO, 103)) AS FECHA, " & _
              "MAX(CAST(CI.FECINGRESO AS DATETIME)) AS FECHAORDEN, " & _
              "MAX(CAST(CI.FECGRA AS DATETIME)) AS HORAORDEN, " & _
              "MAX(C.NUMCAJA) AS NUMCAJA, " & _
              "MAX(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
              "MAX(RTRIM(TE.NUMTIPOEGRESO)) AS TIPO , " & _
              "MAX(RTRIM(TE.DESTIPOEGRESO)) AS CONCEPTO, " & _
              "MAX(CI.CODMONEDA) AS CODMONEDA, " & _
              "MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, " & _
              "SUM(CI.IMPORTE) AS IMPORTE, " & _
              "SUM(CI.IMPORTE * CI.COTIZACION1) AS IMPORTEINFORME, " & _
              "MAX(RTRIM(T.NUMTURNO)) AS NUMTURNO, " & _
              "MAX(RTRIM(T.DESTURNO)) AS DESTURNO, " & _
              "MAX(T.CODTURNO) AS CODTURNO " & _
              "FROM CAJAINGRESOS CI INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & _
              " INNER JOIN TIPOEGRESO TE ON CI.CODTIPOEGRESO = TE.CODTIPOEGRESO  " & _
              "INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA " & _
              " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
              " INNER JOIN TURNO T ON CI.CODTURNO = T.CODTURNO " & _
              " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA= CI.NUMAPERTURA " & _
              "WHERE CI.TIPOINGRESO = 1 " & _
              "AND CI.CODEMPRESA = " & empCodigo & "  " & _
            condicionesIngreso & " " & CONDICIONAPERTURA & _
            " GROUP BY C.NUMCAJA, CI.CODTURNO, CI.CODTIPOEGRESO, CI.CODMONEDA " & _
            "UNION ALL /*EGRESOS*/ SELECT MAX(2) AS MOVIMIENTO, MAX(CONVERT(VARCHAR(10), CE.FECHAMOVIMIENTO, 103)) AS FECHA, " & _
            "MAX(CAST(CE.FECHAMOVIMIENTO AS DATETIME)) AS FECHAORDEN, " & _
            "MAX(CAST(CE.FECGRA AS DATETIME)) AS HORAORDEN, " & _
            "MAX(C.NUMCAJA) AS NUMCAJA, " & _
            "MAX(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
            "MAX(RTRIM(TE.NUMTIPOEGRESO)) AS TIPO, " & _
            "MAX(RTRIM(TE.DESTIPOEGRESO)) AS CONCEPTO, " & _
            "MAX(CE.CODMONEDA) AS CODMONEDA, " & _
            "MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, " & _
            "SUM(CE.IMPORTE) AS IMPORTE, " & _
            "SUM(CE.IMPORTE * CE.COTIZACION1) AS IMPORTEINFORME, " & _
            "MAX(RTRIM(T.NUMTURNO)) AS NUMTURNO, " & _
            "MAX(RTRIM(T.DESTURNO)) AS DESTURNO, " & _
            "MAX(T.CODTURNO) AS CODTURNO " & _
            "FROM CAJAEGRESOS CE INNER JOIN CAJA C ON CE.NUMCAJA = C.NUMCAJA " & _
            " INNER JOIN TIPOEGRESO TE ON CE.CODTIPOEGRESO = TE.CODTIPOEGRESO   " & _
            "INNER JOIN MONEDA M ON CE.CODMONEDA = M.CODMONEDA " & _
            " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
            " INNER JOIN TURNO T ON CE.CODTURNO = T.CODTURNO " & _
            " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA= CE.NUMAPERTURA " & _
            "WHERE CE.CODEMPRESA = " & empCodigo & " " & _
            condicionesEgreso & " " & _
            CONDICIONAPERTURA & _
            " GROUP BY C.NUMCAJA, CE.CODTURNO, CE.CODTIPOEGRESO, CE.CODMONEDA " & _
            "UNION ALL /*FACTURAS COBRADAS*/ SELECT MAX(1) AS MOVIMIENTO, MAX(CONVERT(VARCHAR(10), CI.FECINGRESO, 103)) AS FECHA, " & _
            "MAX(CAST(CI.FECINGRESO AS DATETIME)) AS FECHAORDEN, " & _
            "MAX(CAST(CI.FECGRA AS DATETIME)) AS HORAORDEN, " & _
            "MAX(C.NUMCAJA) AS NUMCAJA, " & _
            "MAX(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
            "MAX(RTRIM(TF.NUMFORCOBRO)) AS TIPO, " & _
            "MAX(RTRIM(TF.DESFORCOBRO) + ' POR FACTURAS CONTADO ') AS CONCEPTO, " & _
            "MAX(CF.CODMONEDA) AS CODMONEDA, " & _
            "MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, " & _
            "SUM(CF.IMPORTE) AS IMPORTE, " & _
            "SUM(CF.IMPORTE * CF.COTIZACION1) AS IMPORTEINFORME, " & _
            "MAX(RTRIM(T.NUMTURNO)) AS NUMTURNO, " & _
            "MAX(RTRIM(T.DESTURNO)) AS DESTURNO, " & _
            "MAX(T.CODTURNO) AS CODTURNO " & _
            "FROM CAJAINGRESOS CI INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & _
            " INNER JOIN CAJAFORMACOBRO CF ON CI.CODINGRESO = CF.CODINGRESO " & _
            " INNER JOIN TIPOFORMACOBRO TF ON CF.CODFORCOBRO = TF.CODFORCOBRO " & _
            " INNER JOIN MONEDA M ON CF.CODMONEDA = M.CODMONEDA " & _
            " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
            " INNER JOIN TURNO T ON CI.CODTURNO = T.CODTURNO " & _
            " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA= CI.NUMAPERTURA " & _
            "WHERE CI.TIPOINGRESO = 0 " & _
            "AND CI.CODEMPRESA = " & empCodigo & " " & _
            condicionesIngreso & " " & _
            CONDICIONAPERTURA & _
            " GROUP BY C.NUMCAJA, CI.CODTURNO, CF.CODFORCOBRO, CF.CODMONEDA " & _
            "UNION ALL /*VUELTO*/ SELECT MAX(1) AS MOVIMIENTO, MAX(CONVERT(VARCHAR(10), CI.FECINGRESO, 103)) AS FECHA, " & _
            "MAX(CAST(CI.FECINGRESO AS DATETIME)) AS FECHAORDEN, " & _
            "MAX(CAST(CI.FECGRA AS DATETIME)) AS HORAORDEN, " & _
            "MAX(C.NUMCAJA) AS NUMCAJA, " & _
            "MAX(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
            "MAX('EFE') AS TIPO, " & _
            "('EFECTIVO POR FACTURAS CONTADO ') AS CONCEPTO, " & _
            "MAX(CI.CODMONEDA) AS CODMONEDA, " & _
            "MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, " & _
            "SUM(CI.VUELTO) * -1 AS IMPORTE, " & _
            "SUM(CI.VUELTO * CI.COTIZACION1) * -1 AS IMPORTEINFORME, " & _
            "MAX(RTRIM(T.NUMTURNO)) AS NUMTURNO, " & _
            "MAX(RTRIM(T.DESTURNO)) AS DESTURNO, " & _
            "MAX(T.CODTURNO) AS CODTURNO " & _
            "FROM CAJAINGRESOS CI INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & _
            " INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA  " & _
            " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
            " INNER JOIN TURNO T ON CI.CODTURNO = T.CODTURNO " & _
            " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA= CI.NUMAPERTURA " & _
            "WHERE CI.TIPOINGRESO = 0 " & _
            "AND CI.CODEMPRESA = " & empCodigo & " " & _
            condicionesIngreso & " " & _
            CONDICIONAPERTURA & _
            " GROUP BY C.NUMCAJA, CI.CODTURNO, CI.CODMONEDA " & _
            "ORDER BY CAJA, CODTURNO, MOVIMIENTO, CONCEPTO, NUMMONEDA"

        Try
            ds.ReadXml(direccion)
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            ' The reader stays open on sqlc while the loop copies each grouped row into a new
            ' Detalle row. Campo1 keeps the 1 or 2 movement kind so the report can tell incomes
            ' from expenses.
            dr = cmd.ExecuteReader
            While dr.Read
                row = ds.Tables("Detalle").NewRow
                row.Item("Campo1") = dr("MOVIMIENTO")
                row.Item("Campo2") = dr("CAJA")
                row.Item("Campo3") = dr("CONCEPTO")
                row.Item("Campo4") = dr("NUMMONEDA")
                row.Item("Campo5") = dr("NUMTURNO")
                row.Item("Campo6") = dr("DESTURNO")
                ' Incomes, including the negative change rows, go to Numero1 and Numero2. Every
                ' other kind is treated as an expense and goes to Numero3 and Numero4, which
                ' leaves the other pair empty.
                If dr("MOVIMIENTO") = 1 Then
                    row.Item("Numero1") = dr("IMPORTE")
                    ' Numero2 is the amount in the report currency. It is kept as is when the
                    ' group's currency is the report currency. Otherwise the base amount is
                    ' divided by the report rate. Example: IMPORTEINFORME 700000 with cotizacion
                    ' "7000" gives 100, rounded to canDecimales places. cotizacion is a String and
                    ' is converted implicitly for the division.
                    If codMoneda = dr("CODMONEDA") Then
                        row.Item("Numero2") = dr("IMPORTE")
                    Else
                        row.Item("Numero2") = Math.Round(dr("IMPORTEINFORME") / cotizacion, canDecimales)
                    End If
                Else
                    row.Item("Numero3") = dr("IMPORTE")
                    ' Same currency test and conversion as for incomes, feeding the expense pair
                    ' instead.
                    If codMoneda = dr("CODMONEDA") Then
                        row.Item("Numero4") = dr("IMPORTE")
                    Else
                        row.Item("Numero4") = Math.Round(dr("IMPORTEINFORME") / cotizacion, canDecimales)
                    End If
                End If
                ds.Tables("Detalle").Rows.Add(row)
            End While

            ' A single Cabecera row echoes the filter values and the report rate, so the printed
            ' header shows what the figures were built from. It is added only if the detail loop
            ' finished without an exception.
            row = ds.Tables("Cabecera").NewRow
            row.Item("Campo1") = empDescripcion
            row.Item("Campo2") = desdeFecha
            row.Item("Campo3") = hastaFecha
            row.Item("Campo4") = desdeCaja
            row.Item("Campo5") = hastaCaja
            row.Item("Campo6") = moneda
            row.Item("Campo7") = desturno1
            row.Item("Campo8") = desturno2
            row.Item("Numero2") = cotizacion
            row.Item("Campo9") = NUMAPERTURA
            ds.Tables("Cabecera").Rows.Add(row)
        Catch ex As Exception
            ' Any failure is shown in a message box and swallowed. The caller still receives ds
            ' with whatever rows were added before the error.
            MsgBox(ex.ToString)
        Finally
            ' Both connections are handed to ser.Cerrar whether or not the query succeeded.
            ser.Cerrar(sqlc)
            ser.Cerrar(sqlc1)
        End Try

        Return ds
    End Function
#End Region

#Region "RECIBO"

    ''' <summary>
    ''' Produces the printable data for one collection receipt. It reads every payment line of the
    ''' collection, then writes one Detalle row per line. Each row holds the receipt number,
    ''' operator, spaced-out date, client, amount text and the sales the collection paid.
    ''' </summary>
    Public Function impRecibo(ByVal codCobranza As Long) As DataSet
        ds.Clear()
        sql = ""
        ' Three UNION ALL branches split the collection by form of payment. Cash ('EFE') carries
        ' its amount as MONTO. Checks ('CHE') give one row per received check, with its bank and
        ' due date. Every other form takes its text from DEFINIDOS, which is left-joined so a
        ' missing entry still yields a row. The ORDER BY applies to the combined result.
        sql = " SELECT C.CODCOBRANZA, C.CODMONEDA, C.CODFORCOBRO, " & _
        " RTRIM(TC.DESCOMPROBANTE) AS DESTIPOCOMPRO, " & _
        "RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, " & _
        "RTRIM(C.NUMCOMPROBANTE) AS NUMERO, " & _
        " RTRIM(U.DESUSUARIO) AS USUARIO, " & _
        " CONVERT(VARCHAR(10), C.FECHACOBRO, 103) AS FECHACOBRO, " & _
        " LTRIM(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE, " & _
        "RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, " & _
        " RTRIM(CL.RUC) AS RUC, " & _
        "RTRIM(CL.NUMCEDULA) AS NUMCEDULA, " & _
        " C.IMPORTERECIBO, " & _
        " RTRIM(TF.DESFORCOBRO) AS DESFORCOBRO, " & _
        "C.IMPORTECOBRO, " & _
        " RTRIM(TF.DESFORCOBRO) AS CHEQUE, '' AS BANCO, '' AS VENCIMIENTO, " & _
        "C.IMPORTECOBRO AS MONTO,0 AS VALORBILLETE  " & _
        " FROM COBRANZAS C  INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = " & _
        "C.CODCOMPROBANTE  " & _
        " INNER JOIN CLIENTES CL ON CL.CODCLIENTE = C.CODCLIENTE  " & _
        " INNER JOIN USUARIO U ON U.CODUSUARIO = C.CODUSUARIO " & _
        " AND U.CODEMPRESA = C.CODEMPRESA " & _
        " INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = C.CODFORCOBRO  " & _
        " WHERE TF.NUMFORCOBRO = 'EFE'" & _
        " AND C.CODCOBRANZA = " & codCobranza & _
        " UNION ALL " & _
        " SELECT C.CODCOBRANZA, C.CODMONEDA, C.CODFORCOBRO, " & _
        " RTRIM(TC.DESCOMPROBANTE) AS DESTIPOCOMPRO, " & _
        "RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, " & _
        "RTRIM(C.NUMCOMPROBANTE) AS NUMERO, " & _
        " RTRIM(U.DESUSUARIO) AS USUARIO, " & _
        " CONVERT(VARCHAR(10), C.FECHACOBRO, 103) AS FECHACOBRO, " & _
        " LTRIM(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE, " & _
        "RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, " & _
        " RTRIM(CL.RUC) AS RUC, " & _
        "RTRIM(CL.NUMCEDULA) AS NUMCEDULA,  C.IMPORTERECIBO, " & _
        " RTRIM(TF.DESFORCOBRO) AS DESFORCOBRO, " & _
        "C.IMPORTECOBRO, " & _
       " UPPER(RTRIM(D.DESDEFINIDO)) AS CHEQUE, RTRIM(TF.DESFORCOBRO) AS BANCO, '' AS VENCIMIENTO, " & _
       " 0 AS MONTO, 0 AS VALORBILLETE " & _
       " FROM COBRANZAS C " & _
       "INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = C.CODCOMPROBANTE " & _
       " INNER JOIN CLIENTES CL ON CL.CODCLIENTE = C.CODCLIENTE " & _
       " INNER JOIN USUARIO U ON U.CODUSUARIO = C.CODUSUARIO " & _
       " AND U.CODEMPRESA = C.CODEMPRESA " & _
       " INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = C.CODFORCOBRO " & _
       " LEFT OUTER JOIN DEFINIDOS D ON D.CODCOBRANZA = C.CODCOBRANZA " & _
       " AND D.CODFORCOBRO = C.CODFORCOBRO " & _
       " AND D.CODMONEDA = C.CODMONEDA " & _
       " WHERE TF.NUMFORCOBRO NOT IN ('EFE', 'CHE')" & _
       " AND C.CODCOBRANZA = " & codCobranza & _
       " UNION ALL " & _
       " SELECT C.CODCOBRANZA, C.CODMONEDA, C.CODFORCOBRO, " & _
       " RTRIM(TC.DESCOMPROBANTE) AS DESTIPOCOMPRO, " & _
       "RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, " & _
        "RTRIM(C.NUMCOMPROBANTE) AS NUMERO, " & _
        " RTRIM(U.DESUSUARIO) AS USUARIO, " & _
        " CONVERT(VARCHAR(10), C.FECHACOBRO, 103) AS FECHACOBRO, " & _
        " LTRIM(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE, " & _
        "RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, " & _
        " RTRIM(CL.RUC) AS RUC, " & _
        "RTRIM(CL.NUMCEDULA) AS NUMCEDULA, " & _
        " C.IMPORTERECIBO, " & _
        " RTRIM(TF.DESFORCOBRO) AS DESFORCOBRO, C.IMPORTECOBRO, " & _
        " RTRIM(CR.NUMCHEQUE) AS CHEQUE, " & _
        "RTRIM(B.DESBANCO) AS BANCO, CONVERT(VARCHAR(10), CR.FECHAVCTO, 103) AS VENCIMIENTO, " & _
        " CR.IMPORTE AS MONTO, 0 AS VALORBILLETE " & _
        " FROM COBRANZAS C INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = C.CODCOMPROBANTE " & _
        " INNER JOIN CLIENTES CL ON CL.CODCLIENTE = C.CODCLIENTE " & _
        " INNER JOIN USUARIO U ON U.CODUSUARIO = C.CODUSUARIO " & _
        " AND U.CODEMPRESA = C.CODEMPRESA " & _
        " INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = C.CODFORCOBRO " & _
        " INNER JOIN CHEQUERECIBIDO CR ON CR.CODCOBRANZA = C.CODCOBRANZA " & _
        " AND CR.COB_CODMONEDA = C.CODMONEDA " & _
        " AND CR.CODFORCOBRO = C.CODFORCOBRO " & _
        " INNER JOIN BANCO B ON B.CODBANCO = CR.CODBANCO  WHERE TF.NUMFORCOBRO = 'CHE' " & _
        "AND C.CODCOBRANZA = " & codCobranza & _
        " ORDER BY DESFORCOBRO, VALORBILLETE DESC, CHEQUE, BANCO, VENCIMIENTO "

        Try
            ds.ReadXml(direccion)
            ser.Leer()
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            ' The whole result is buffered into dtRecibo first. RetornaVentasCobradas, called
            ' inside the loop, reuses sql, cmd and sqlc and closes sqlc, but the loop reads only
            ' the in-memory dtRecibo rows.
            Dim dtRecibo As New DataTable("RECIBO")
            da = New SqlDataAdapter(cmd)
            da.Fill(dtRecibo)

            Dim dtVenta As New DataTable

            ' A collection paid in several ways returns several rows. Each becomes its own Detalle
            ' row repeating the same receipt data.
            For i As Integer = 0 To dtRecibo.Rows.Count - 1
                row = ds.Tables("Detalle").NewRow
                row.Item("Campo1") = 1
                row.Item("Campo2") = "( " & dtRecibo.Rows(i)("NUMERO") & " )"
                row.Item("Campo10") = "( OPERADOR :" & dtRecibo.Rows(i)("USUARIO") & " )"
                ' FECHACOBRO arrives as dd/mm/yyyy text (style 103) and is converted implicitly to
                ' Date using the current culture.
                Dim fechaVta As Date = dtRecibo.Rows(i)("FECHACOBRO")
                ' Joins the day, the upper-cased textomes value for the month number and the
                ' two-digit year, separated by fixed runs of spaces. For day 7 of month 3 in a
                ' year ending in 25, it gives "7", spaces, textomes(3) upper-cased, spaces, "25".
                row.Item("Campo5") = fechaVta.Day & "                        " & _
                textomes(fechaVta.Month).ToUpper & "                       " & Format(fechaVta, "yy")
                row.Item("Campo6") = dtRecibo.Rows(i)("CLIENTE") & " ( " & dtRecibo.Rows(i)("NUMCLIENTE") & " )"
                ' CDec turns the Object cell into a Decimal for NumeroaLetras, and ".------" is
                ' appended to its text. Numero9 keeps the numeric total.
                row.Item("Campo9") = Global.Funcion.Funcion.NumeroaLetras(CDec(dtRecibo.Rows(i)("IMPORTERECIBO"))) & ".------"
                row.Item("Numero9") = dtRecibo.Rows(i)("IMPORTERECIBO")
                dtVenta.Rows.Clear()
                ' The returned table replaces dtVenta, so the Rows.Clear above only touches the
                ' previous instance.
                dtVenta = RetornaVentasCobradas(dtRecibo.Rows(i)("CODCOBRANZA"))

                Dim strFechaVta As String = ""
                ' For two sales this builds "COBRO " + first DESCOMPROBANTE + " " + first
                ' FECHAVENTA + ", " + second FECHAVENTA. The comprobante description comes from
                ' the first sale only.
                For j As Integer = 0 To dtVenta.Rows.Count - 1
                    If j = 0 Then
                        strFechaVta = "COBRO " & dtVenta.Rows(j)("DESCOMPROBANTE") & " " & dtVenta.Rows(j)("FECHAVENTA")
                    Else
                        strFechaVta &= ", " & dtVenta.Rows(j)("FECHAVENTA")
                    End If
                Next
                ' When there are no linked sales, including when RetornaVentasCobradas returns an
                ' empty table after a failed query, the fixed advance-payment text is used
                ' instead.
                If strFechaVta <> "" Then
                    row.Item("Campo4") = strFechaVta
                Else
                    row.Item("Campo4") = "COBRO ANTICIPADO "
                End If

                ds.Tables("Detalle").Rows.Add(row)
            Next
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ' Only sqlc is closed here. RetornaVentasCobradas also closes it at the end of each of
            ' its calls.
            ser.Cerrar(sqlc)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Returns the sales settled by one collection, linked through FACTURAAFECTADA and sorted by
    ''' sale date. Unlike the report queries, the key travels as a SQL parameter. Because
    ''' CodCobranza is declared As String, AddWithValue sends it as a string parameter.
    ''' </summary>
    Public Function RetornaVentasCobradas(ByVal CodCobranza As String) As DataTable
        Dim dt As New DataTable

        sql = ""
        ' SUBSTRING from position 4 for 7 characters turns "dd/mm/yyyy" into "mm/yyyy". ISNULL
        ' turns missing dates or descriptions into empty strings, so impRecibo can concatenate
        ' them without meeting DBNull.
        sql = " SELECT ISNULL(SUBSTRING(CONVERT(VARCHAR(10), V.FECHAVENTA, 103),4,7),'') AS FECHAVENTA, " & _
                " ISNULL(RTRIM(TC.DESCOMPROBANTE),'') AS DESCOMPROBANTE " & _
                " FROM VENTAS V INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = V.CODCOMPROBANTE " & _
                " INNER JOIN FACTURAAFECTADA FA ON FA.CODVENTA = V.CODVENTA " & _
                " WHERE CODCOBRANZA = @CodCobranza" & _
                "  ORDER BY CAST(V.FECHAVENTA AS DATETIME) "

        Try

            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            ' Parameters are cleared before adding and again in Finally, so the shared cmd does
            ' not carry @CodCobranza into the next query another method runs on it.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@CodCobranza", CodCobranza)
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)
        Catch ex As Exception
            ' On error the message is shown, and dt is returned as filled so far, possibly with no
            ' rows.
            MsgBox(ex.ToString)
        Finally
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try
        Return dt
    End Function

#End Region

End Class
