Imports System.Data
Imports System.Data.SqlClient
Imports BD

Partial Public Class Informes

    ''' <summary>
    ''' Builds the values summary report. One SQL statement stacks five row sets with UNION ALL:
    ''' cash and cheque balances taken from register closings (ORDEN 1), then receipts split into
    ''' cash by banknote, cheques by bank and number, and other payment forms by defined item (ORDEN
    ''' 2). Each result row becomes one Detalle row, and one Cabecera row carries the filter texts.
    ''' condicionesContado and condicionesCredito are SQL fragments pasted after the WHERE
    ''' conditions, so each must be empty or begin with AND.
    ''' </summary>
    Public Function InfResumenValores(ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desdeCobrador As String, ByVal hastaCobrador As String, ByVal desdeMoneda As String, ByVal hastaMoneda As String, ByVal codMoneda As Integer, ByVal moneda As String, ByVal cotizacion As Decimal, ByVal condicionesContado As String, ByVal condicionesCredito As String, ByVal formato As Byte) As DataSet
        ' Emptying the shared data set first keeps rows from an earlier report out of this one. It
        ' runs before the Try, ahead of reading the schema again.
        ds.Clear()

        Try
            ' Loads the report layout from the path in direccion. The Detalle and Cabecera tables
            ' filled below must exist in it; if one is missing, looking it up by name gives
            ' Nothing and the first NewRow call throws, which the outer Catch reports.
            ds.ReadXml(direccion)
            sql = ""
            ' The payment-form total of a credit row counts only the receipts of the report's company that
            ' pass the caller's conditions.
            Dim cobrosPedidos As String = "  AND COB.CODCOBRANZA IN (SELECT C.CODCOBRANZA FROM COBRANZAS C INNER JOIN TIPOFORMACOBRO TC ON TC.CODFORCOBRO = C.CODFORCOBRO INNER JOIN MONEDA M ON M.CODMONEDA = C.CODMONEDA " & _
                  "  INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = C.CODCOBRADOR WHERE C.CODEMPRESA = " & empCodigo & " " & condicionesCredito & ")"
            ' condicionesCredito lands in each credit WHERE clause and also, through
            ' cobrosPedidos, inside that subquery, where only the aliases C, TC, M and CO exist. A
            ' credit condition naming any other alias breaks the whole statement.
            sql = ""
            ' Every branch returns the same fifteen columns in the same order, as UNION ALL
            ' requires. FECHA is the date as dd/mm/yyyy text (style 103), while FECHAORDEN keeps
            ' the datetime, because sorting the text would put 01/02 before 15/01. In the cash
            ' credit branch, grouping by CODBILLETE gives one row per banknote: 3 and 2 notes of
            ' 100 on one day give CANTIDAD 5, IMPORTE 100, TOTAL 500. ISNULL keeps a receipt
            ' without a breakdown as one zero row.
            sql = " /*RESUMEN DE VALORES COBRO CONTADO*/ " & _
                  " SELECT CONVERT(VARCHAR(10), MAX(CC.FECCIERRE), 103) AS FECHA, " & _
                  " MAX(CC.FECCIERRE) AS FECHAORDEN, " & _
                  " 1 AS ORDEN, " & _
                  " MAX(CS.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, " & _
                  " MAX(CS.CODFORCOBRO) AS CODFORCOBRO, " & _
                  " MAX(RTRIM(TC.NUMFORCOBRO)) AS NUMFORCOBRO, MAX(RTRIM(TC.DESFORCOBRO)) AS DESFORCOBRO, " & _
                  " SUM(CS.SALDOCIERRE) AS IMPORTEFORMACOBRO, " & _
                  " '' AS NUMBILLETE, '' AS DESBILLETE, 1 AS CANTIDAD, SUM(CS.SALDOCIERRE) AS IMPORTE, SUM(CS.SALDOCIERRE) AS TOTAL " & _
                  " FROM CAJACIERRE CC INNER JOIN CAJA CA ON CA.NUMCAJA = CC.NUMCAJA " & _
                  " INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = CA.CODCOBRADOR " & _
                  " INNER JOIN CAJASALDO CS ON CS.NUMCIERRE = CC.NUMCIERRE " & _
                  " INNER JOIN TIPOFORMACOBRO TC ON TC.CODFORCOBRO = CS.CODFORCOBRO " & _
                  " INNER JOIN MONEDA M ON M.CODMONEDA = CS.CODMONEDA " & _
                  " WHERE " & _
                  "CC.CODEMPRESA = " & empCodigo & " AND TC.NUMFORCOBRO = 'EFE' " & condicionesContado & _
                  " GROUP BY CC.FECCIERRE, CS.CODMONEDA, CS.CODFORCOBRO " & _
                  " UNION ALL " & _
                  " SELECT CONVERT(VARCHAR(10), MAX(CC.FECCIERRE), 103) AS FECHA, " & _
                  " MAX(CC.FECCIERRE) AS FECHAORDEN, " & _
                  " 1 AS ORDEN, " & _
                  " MAX(CS.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, " & _
                  " MAX(CS.CODFORCOBRO) AS CODFORCOBRO, " & _
                  " MAX(RTRIM(TC.NUMFORCOBRO)) AS NUMFORCOBRO, MAX(RTRIM(TC.DESFORCOBRO)) AS DESFORCOBRO, " & _
                  " SUM(CS.SALDOCIERRE) AS IMPORTEFORMACOBRO, " & _
                  " '' AS NUMBILLETE, '' AS DESBILLETE, 1 AS CANTIDAD, SUM(CS.SALDOCIERRE) AS IMPORTE, SUM(CS.SALDOCIERRE) AS TOTAL " & _
                  " FROM CAJACIERRE CC INNER JOIN CAJA CA ON CA.NUMCAJA = CC.NUMCAJA " & _
                  " INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = CA.CODCOBRADOR " & _
                  " INNER JOIN CAJASALDO CS ON CS.NUMCIERRE = CC.NUMCIERRE " & _
                  " INNER JOIN TIPOFORMACOBRO TC ON TC.CODFORCOBRO = CS.CODFORCOBRO " & _
                  " INNER JOIN MONEDA M ON M.CODMONEDA = CS.CODMONEDA " & _
                  " WHERE " & _
                  "CC.CODEMPRESA = " & empCodigo & " AND TC.NUMFORCOBRO = 'CHE' " & condicionesContado & _
                  " GROUP BY CC.FECCIERRE, CS.CODMONEDA, CS.CODFORCOBRO " & _
                  " UNION ALL " & _
                  " /*RESUMEN DE VALORES COBRO CREDITO*/ " & _
                  " SELECT CONVERT(VARCHAR(10), MAX(C.FECHACOBRO), 103) AS FECHA, " & _
                  " MAX(C.FECHACOBRO) AS FECHAORDEN, " & _
                  " 2 AS ORDEN, " & _
                  " MAX(C.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, " & _
                  " MAX(C.CODFORCOBRO) AS CODFORCOBRO, " & _
                  " MAX(RTRIM(TC.NUMFORCOBRO)) AS NUMFORCOBRO, MAX(RTRIM(TC.DESFORCOBRO)) AS DESFORCOBRO, " & _
                  " (SELECT SUM(COB.IMPORTECOBRO) FROM COBRANZAS COB WHERE COB.CODFORCOBRO = C.CODFORCOBRO AND COB.FECHACOBRO = C.FECHACOBRO AND COB.CODMONEDA = C.CODMONEDA " & _
                  cobrosPedidos & ") AS IMPORTEFORMACOBRO, " & _
                  " ISNULL(MAX(RTRIM(B.NUMBILLETE)), '') AS NUMBILLETE, ISNULL(MAX(RTRIM(B.DESBILLETE)), '') AS DESBILLETE, ISNULL(SUM(DBDD.CANTIDAD), 0) AS CANTIDAD, ISNULL(MAX(DBDD.IMPORTE), 0) AS IMPORTE, ISNULL(SUM(DBDD.CANTIDAD * DBDD.IMPORTE), 0) AS TOTAL " & _
                  " FROM COBRANZAS C INNER JOIN TIPOFORMACOBRO TC ON TC.CODFORCOBRO = C.CODFORCOBRO " & _
                  " INNER JOIN MONEDA M ON M.CODMONEDA = C.CODMONEDA " & _
                  " INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = C.CODCOBRADOR " & _
                  " LEFT OUTER JOIN DESGLOSEBILLETE DB ON DB.CODCOBRANZA = C.CODCOBRANZA " & _
                  " AND DB.MON_CODMONEDA = C.MON_CODMONEDA " & _
                  " AND DB.CODFORCOBRO = C.CODFORCOBRO " & _
                  " LEFT OUTER JOIN DESGLOSEBILLETEDETALLE DBD ON DBD.CODDESGLOSE = DB.CODDESGLOSE " & _
                  " LEFT OUTER JOIN DESGLOSEBILLETEDET DBDD ON DBDD.CODDESGLOSE = DBD.CODDESGLOSE " & _
                  " AND DBDD.CODMONEDA = DBD.CODMONEDA " & _
                  " LEFT OUTER JOIN BILLETES B ON B.CODBILLETE = DBDD.CODBILLETE " & _
                  " WHERE " & _
                  "C.CODEMPRESA = " & empCodigo & " AND TC.NUMFORCOBRO = 'EFE' " & condicionesCredito & _
                  " GROUP BY C.FECHACOBRO, C.CODMONEDA, C.CODFORCOBRO, DBDD.CODBILLETE " & _
                  " UNION ALL " & _
                  " SELECT CONVERT(VARCHAR(10), MAX(C.FECHACOBRO), 103) AS FECHA, " & _
                  " MAX(C.FECHACOBRO) AS FECHAORDEN, " & _
                  " 2 AS ORDEN, " & _
                  " MAX(C.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, " & _
                  " MAX(C.CODFORCOBRO) AS CODFORCOBRO, " & _
                  " MAX(RTRIM(TC.NUMFORCOBRO)) AS NUMFORCOBRO, MAX(RTRIM(TC.DESFORCOBRO)) AS DESFORCOBRO, " & _
                  " (SELECT SUM(COB.IMPORTECOBRO) FROM COBRANZAS COB WHERE COB.CODFORCOBRO = C.CODFORCOBRO AND COB.FECHACOBRO = C.FECHACOBRO AND COB.CODMONEDA = C.CODMONEDA " & _
                  cobrosPedidos & ") AS IMPORTEFORMACOBRO, " & _
                  " MAX(RTRIM(B.DESBANCO)) AS NUMBILLETE, MAX(RTRIM(CH.NUMCHEQUE)) AS DESBILLETE, 1 AS CANTIDAD, SUM(CH.IMPORTE) AS IMPORTE, SUM(CH.IMPORTE) AS TOTAL " & _
                  " FROM COBRANZAS C INNER JOIN TIPOFORMACOBRO TC ON TC.CODFORCOBRO = C.CODFORCOBRO " & _
                  " INNER JOIN MONEDA M ON M.CODMONEDA = C.CODMONEDA " & _
                  " INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = C.CODCOBRADOR " & _
                  " INNER JOIN CHEQUERECIBIDO CH ON CH.CODCOBRANZA = C.CODCOBRANZA " & _
                  " AND CH.COB_CODMONEDA = C.CODMONEDA " & _
                  " AND CH.CODFORCOBRO = C.CODFORCOBRO " & _
                  " INNER JOIN BANCO B ON B.CODBANCO = CH.CODBANCO " & _
                  " WHERE " & _
                  "C.CODEMPRESA = " & empCodigo & " AND TC.NUMFORCOBRO = 'CHE' " & condicionesCredito & _
                  " GROUP BY C.FECHACOBRO, C.CODMONEDA, C.CODFORCOBRO, CH.CODBANCO, CH.NUMCHEQUE " & _
                  " UNION ALL " & _
                  " SELECT CONVERT(VARCHAR(10), MAX(C.FECHACOBRO), 103) AS FECHA, " & _
                  " MAX(C.FECHACOBRO) AS FECHAORDEN, " & _
                  " 2 AS ORDEN, " & _
                  " MAX(C.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, " & _
                  " MAX(C.CODFORCOBRO) AS CODFORCOBRO, " & _
                  " MAX(RTRIM(TC.NUMFORCOBRO)) AS NUMFORCOBRO, MAX(RTRIM(TC.DESFORCOBRO)) AS DESFORCOBRO, " & _
                  " (SELECT SUM(COB.IMPORTECOBRO) FROM COBRANZAS COB WHERE COB.CODFORCOBRO = C.CODFORCOBRO AND COB.FECHACOBRO = C.FECHACOBRO AND COB.CODMONEDA = C.CODMONEDA " & _
                  cobrosPedidos & ") AS IMPORTEFORMACOBRO, " & _
                  " ISNULL(MAX(RTRIM(D.DESDEFINIDO)), '') AS NUMBILLETE, '' AS DESBILLETE, 1 AS CANTIDAD, ISNULL(SUM(D.IMPORTE), 0) AS IMPORTE, ISNULL(SUM(D.IMPORTE), 0) AS TOTAL " & _
                  " FROM COBRANZAS C INNER JOIN TIPOFORMACOBRO TC ON TC.CODFORCOBRO = C.CODFORCOBRO " & _
                  " INNER JOIN MONEDA M ON M.CODMONEDA = C.CODMONEDA " & _
                  " INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = C.CODCOBRADOR " & _
                  " LEFT OUTER JOIN DEFINIDOS D ON D.CODCOBRANZA = C.CODCOBRANZA " & _
                  " AND D.CODMONEDA = C.CODMONEDA " & _
                  " AND D.CODFORCOBRO = C.CODFORCOBRO " & _
                  " WHERE " & _
                  "C.CODEMPRESA = " & empCodigo & " AND TC.NUMFORCOBRO NOT IN ('EFE', 'CHE') " & condicionesCredito & _
                  " GROUP BY C.FECHACOBRO, C.CODMONEDA, C.CODFORCOBRO, CODDEFINIDO " & _
                  " ORDER BY FECHAORDEN, ORDEN, NUMMONEDA, NUMFORCOBRO, IMPORTE DESC "
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            ' The closing ORDER BY applies to the whole union: by date, closings before receipts,
            ' then currency, form code and largest IMPORTE first. That is the order in which rows
            ' reach Detalle.
            dr = cmd.ExecuteReader
            ' The inner block catches only SqlException raised while reading. ExecuteReader sits
            ' outside it, so a malformed statement, or any non-SQL failure, goes to the outer
            ' Catch.
            Try
                While dr.Read
                    row = ds.Tables("Detalle").NewRow()
                    row.Item("Campo1") = dr.Item("FECHA")
                    ' ORDEN is fixed per branch in the query. It separates closing-balance rows
                    ' (1) from receipt rows (2) and chooses the section label.
                    If dr.Item("ORDEN") = 1 Then
                        row.Item("Campo2") = "COBRO DE FACTURAS CONTADO"
                    Else
                        row.Item("Campo2") = "COBRO DE FACTURAS CRÉDITO"
                    End If

                    row.Item("Campo3") = dr.Item("DESMONEDA")
                    ' Joins code and description with a dash, so form CHE shows as "CHE - "
                    ' followed by its description.
                    row.Item("Campo4") = dr.Item("NUMFORCOBRO") & " - " & dr.Item("DESFORCOBRO")
                    ' Campo5 and Campo6 mean different things by branch. They hold the banknote
                    ' code and description for cash receipts, the bank name and cheque number for
                    ' cheques, the defined item text and a blank for other forms, and blanks for
                    ' closing balances.
                    row.Item("Campo5") = dr.Item("NUMBILLETE")
                    row.Item("Campo6") = dr.Item("DESBILLETE")
                    ' The subquery total for the date, currency and form, repeated on every
                    ' breakdown line of that group.
                    row.Item("Numero1") = dr.Item("IMPORTEFORMACOBRO")
                    row.Item("Numero2") = dr.Item("CANTIDAD")
                    row.Item("Numero3") = dr.Item("IMPORTE")
                    ' TOTAL is CANTIDAD times IMPORTE for banknotes and equals IMPORTE for
                    ' cheques, defined items and balances.
                    row.Item("Numero4") = dr.Item("TOTAL")
                    ds.Tables("Detalle").Rows.Add(row)
                End While

                ' The header row is written after the loop. It is present even when the query
                ' returns no rows, but it is missing when a SqlException stops the reading first.
                row = ds.Tables("Cabecera").NewRow()
                row.Item("Campo1") = empDescripcion
                row.Item("Campo2") = desdeFecha
                row.Item("Campo3") = hastaFecha
                row.Item("Campo6") = desdeCobrador
                row.Item("Campo7") = hastaCobrador
                row.Item("Campo10") = desdeMoneda
                row.Item("Campo11") = hastaMoneda
                row.Item("Campo12") = moneda
                ' moneda is copied as text, and formato passes through unchanged as the header's
                ' Numero1.
                row.Item("Numero1") = formato

                ds.Tables("Cabecera").Rows.Add(row)
            Catch ex As SqlException
                ' Errors are shown in a message box and not rethrown. The caller still receives
                ' the data set with whatever rows were added before the failure.
                MsgBox(ex.ToString)
            Finally
                ser.Cerrar(sqlc)
            End Try
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ' Also reached when ReadXml or the command setup fails before the inner Try, where the
            ' inner Finally never runs.
            ser.Cerrar(sqlc)
        End Try
        ' Returns ds itself, the same object each report method here empties at its start.
        Return ds
    End Function

    ''' <summary>
    ''' Lists the company's shifts into Detalle, one code and description per row, with the company
    ''' description as the only Cabecera row. tipo 1 orders by the code left-padded with zeros to
    ''' five characters, so '2' sorts before '10'. Any other value orders by the trimmed code as
    ''' text, where '10' comes before '2'.
    ''' </summary>
    Public Function infTurno(ByVal tipo As Byte) As DataSet
        ds.Clear()
        sql = ""
        ' NUMERO serves only the ordering and is never copied out. A code longer than five
        ' characters makes the REPLICATE count negative, and REPLICATE then returns NULL.
        sql = "SELECT " & _
            "REPLICATE('0',5-LEN(RTRIM(NUMTURNO)))+LTRIM(RTRIM(NUMTURNO)) AS NUMERO, " & _
            "RTRIM(NUMTURNO) AS CODIGO, " & _
            "RTRIM(DESTURNO) AS DESCRIPCION " & _
            "FROM TURNO " & _
            "WHERE CODEMPRESA = " & empCodigo & _
            " ORDER BY "
        If tipo = 1 Then
            sql = sql & " NUMERO"
        Else
            sql = sql & " CODIGO"
        End If
        Try
            ' The schema is read inside the Try, after the SQL text is built. A missing layout
            ' file is therefore reported through the message box, like a query error.
            ds.ReadXml(direccion)

            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            While dr.Read
                row = ds.Tables("Detalle").NewRow
                ' Campo1 receives the trimmed code, not the padded NUMERO.
                row.Item("Campo1") = dr.Item("CODIGO")
                row.Item("Campo2") = dr.Item("DESCRIPCION")
                ds.Tables("Detalle").Rows.Add(row)
            End While
            row = ds.Tables("Cabecera").NewRow
            row.Item("Campo1") = empDescripcion
            ds.Tables("Cabecera").Rows.Add(row)
        Catch ex As Exception
            ' Failures are shown and swallowed. The method still returns ds, possibly with only
            ' part of the rows and no header.
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return ds
    End Function

End Class
