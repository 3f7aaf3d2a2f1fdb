Imports System.Data.SqlClient
Imports BD.ErrorLog

Partial Public Class Informes

#Region "Informe de Rendicion de Cobranzas"
    Public Function InfRendicionCobranzas(ByVal moneda_informe As Long, ByVal moneda_descripcion As String, ByVal cotizacion As Decimal, ByVal CanDecimales As Integer, ByVal cliente_desde As String, ByVal cliente_descripcion_desde As String, ByVal cliente_hasta As String, ByVal cliente_descripcion_hasta As String, ByVal cobrador_desde As String, ByVal cobrador_descripcion_desde As String, ByVal cobrador_hasta As String, ByVal cobrador_descripcion_hasta As String, ByVal fecha_desde As String, ByVal fecha_hasta As String, ByVal codMoneda As Long, Optional ByVal condiciones As String = "", Optional ByVal orden As String = "", Optional ByVal desdeFechaProceso As String = "", Optional ByVal hastaFechaProceso As String = "") As DataSet
        ' Clearing ds first removes rows left over from an earlier report built on the same shared
        ' dataset, which each of these report methods reuses and returns.
        ds.Clear()
        Try
            sql = ""
            ' Grouping by C.CODCOBRANZA forces every other column through MAX. NUMCOBRADORORDEN
            ' left-pads the trimmed collector number with zeros to ten characters so that a text
            ' sort follows numeric order: '7' becomes '0000000007' and sorts before '0000000012'.
            sql += "SELECT MAX(CB.NUMCOBRADOR) AS NUMCOBRADOR, REPLICATE('0',10-LEN(MAX(CB.NUMCOBRADOR)))+LTRIM(RTRIM(MAX(CB.NUMCOBRADOR))) AS NUMCOBRADORORDEN, "
            sql += "MAX(RTRIM(CB.NUMCOBRADOR)) AS NUMCOBRADOR, MAX(RTRIM(CB.DESCOBRADOR)) AS COBRADOR, "
            sql += "MAX(C.MONEDARECIBO) AS CODMONEDA, "
            sql += "C.CODCOBRANZA AS CODCOBRANZA, MAX(CONVERT(VARCHAR(10), C.FECHACOBRO,103)) AS FECHACREDITO, "
            sql += "ISNULL(MAX(RTRIM(TC.NUMTIPOCOMPRO)),'') AS TIPOCREDITO, "
            sql += "ISNULL(MAX(RTRIM(C.NUMCOMPROBANTE)),'') AS NROCREDITO, MAX(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE, "
            sql += "MAX(RTRIM(Z.DESZONA)) AS ZONA, MAX(C.IMPORTERECIBO) AS IMPORTERECIBO, "
            ' IMPORTERECIBOINFORME is the receipt amount multiplied by its stored rate
            ' COTIZACION1MR. Further down it is divided by cotizacion whenever the receipt
            ' currency differs from codMoneda.
            sql += "MAX(C.IMPORTERECIBO * C.COTIZACION1MR) AS IMPORTERECIBOINFORME "
            sql += "FROM COBRANZAS C, SUCURSAL S, COBRADOR CB, TIPOCOMPROBANTE TC, MONEDA M, CLIENTES CL, ZONA Z "
            sql += "WHERE C.CODSUCURSAL = S.CODSUCURSAL AND "
            sql += "C.CODCOBRADOR = CB.CODCOBRADOR AND "
            sql += "C.CODCOMPROBANTE = TC.CODCOMPROBANTE AND "
            sql += "C.CODCLIENTE = CL.CODCLIENTE AND "
            sql += "C.MONEDARECIBO = M.CODMONEDA AND "
            sql += "CL.CODZONA = Z.CODZONA AND "
            ' empCodigo restricts every query in this method to the current company. Its value is
            ' concatenated straight into the SQL text, like the collection codes and the caller's
            ' condiciones and orden.
            sql += "C.CODEMPRESA = " & empCodigo
            ' The correlated COUNT keeps only collections that have at least one
            ' CAJAFACTURASCREDITO row. Other collections never reach the report.
            sql += " AND (SELECT COUNT(CFC.CODCOBRANZA) FROM CAJAFACTURASCREDITO CFC WHERE CFC.CODCOBRANZA = C.CODCOBRANZA) > 0"

            ' condiciones is appended right after the fixed WHERE clauses and before GROUP BY, so
            ' it must be empty or begin with an AND clause. It is the only way rows are filtered
            ' by client, collector or date, because the range parameters are written to the header
            ' only. orden is added after NUMCOBRADORORDEN, so the collector order stays primary.
            If orden.Trim <> "" Then
                sql += condiciones + " GROUP BY C.CODCOBRANZA ORDER BY NUMCOBRADORORDEN, " + orden
            Else
                sql += condiciones + " GROUP BY C.CODCOBRANZA ORDER BY NUMCOBRADORORDEN "
            End If

            ' The XML at direccion is read into ds before any row is created, and the Detalle and
            ' Cabecera tables used below must exist in ds after this call.
            ds.ReadXml(direccion)
            ' The master reader on sqlc stays open for the whole loop. For that reason each detail
            ' query uses its own connection sqlc1 and command cmd1, since an ADO.NET connection
            ' normally allows only one open reader at a time.
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql

            dr = cmd.ExecuteReader
            Try


                ' One detail query is built per master row. Its UNION ALL branches all return BAN
                ' and CAMPO0 to CAMPO8. BAN tells the loop below whether a row is a payment line
                ' (0) or a settled invoice (1).
                Do While dr.Read
                    sql = ""
                    ' The first branch gives the cash payment of the collection ('EFE'), with its
                    ' amount in CAMPO5. The CAJA branch that follows lists the bill breakdown of
                    ' that cash, with quantity, unit value and their product as text in CAMPO2 to
                    ' CAMPO4. For example, 3 bills of 100 give '3', '100.00' and '300.00'. Those
                    ' breakdown rows carry 0 in CAMPO5, so they add nothing to Numero1.
                    sql += "SELECT 0 AS BAN, C.CODCOBRANZA AS CAMPO0, RTRIM(TFC.DESFORCOBRO) AS CAMPO1, '' AS CAMPO2, '' AS CAMPO3, '' AS CAMPO4, C.IMPORTECOBRO AS CAMPO5, "
                    sql += "C.COTIZACION1 AS CAMPO6, C.CODMONEDA AS CAMPO7, ISNULL((SELECT RTRIM(M.NUMMONEDA)+'.'  FROM MONEDA M WHERE M.CODMONEDA = C.CODMONEDA), '') AS CAMPO8 "
                    sql += "FROM COBRANZAS C, TIPOFORMACOBRO TFC "
                    sql += "WHERE C.CODEMPRESA = " & empCodigo
                    sql += " AND C.CODFORCOBRO = TFC.CODFORCOBRO AND TFC.NUMFORCOBRO = 'EFE' AND C.CODCOBRANZA = " & dr.Item("CODCOBRANZA")
                    '# CAJA
                    sql += " UNION ALL " & _
                        " SELECT 0 AS BAN, C.CODCOBRANZA AS CAMPO0, RTRIM(B.DESBILLETE) AS CAMPO1, LTRIM(STR(DBDD.CANTIDAD, 10, 0)) AS CAMPO2, LTRIM(STR(DBDD.IMPORTE, 10, 2)) AS CAMPO3, LTRIM(STR((DBDD.CANTIDAD * DBDD.IMPORTE), 10, 2)) AS CAMPO4, " & _
                        " 0 AS CAMPO5, C.COTIZACION1 AS CAMPO6, DBDD.CODMONEDA AS CAMPO7, " & _
                        " ISNULL((SELECT RTRIM(M.NUMMONEDA)+'.'  FROM MONEDA M WHERE M.CODMONEDA = C.CODMONEDA), '') AS CAMPO8 " & _
                        " FROM COBRANZAS C, TIPOFORMACOBRO TFC, " & _
                        " DESGLOSEBILLETE DB, DESGLOSEBILLETEDETALLE DBD, DESGLOSEBILLETEDET DBDD, BILLETES B " & _
                        " WHERE C.CODEMPRESA = " & empCodigo & _
                        "  AND C.CODFORCOBRO = TFC.CODFORCOBRO " & _
                        " AND TFC.NUMFORCOBRO = 'EFE' " & _
                        " AND C.CODCOBRANZA = " & dr.Item("CODCOBRANZA") & _
                        "  AND DB.CODCOBRANZA = C.CODCOBRANZA " & _
                        " AND DB.MON_CODMONEDA = C.MON_CODMONEDA " & _
                        " AND DB.CODFORCOBRO = C.CODFORCOBRO " & _
                        " AND DBD.CODDESGLOSE = DB.CODDESGLOSE " & _
                        " AND DBDD.CODDESGLOSE = DBD.CODDESGLOSE " & _
                        " AND DBDD.CODMONEDA= DBD.CODMONEDA " & _
                        " AND B.CODBILLETE = DBDD.CODBILLETE"
                    ' Cheques received for the collection: bank in CAMPO2, cheque number in
                    ' CAMPO3, and due date formatted dd/mm/yyyy (style 103) in CAMPO4.
                    sql += " UNION ALL " & _
                           " SELECT  0 AS BAN, CR.CODCOBRANZA AS CAMPO0, RTRIM(TFC.DESFORCOBRO) AS CAMPO1, RTRIM(B.DESBANCO) AS CAMPO2, RTRIM(CR.NUMCHEQUE) AS CAMPO3, CONVERT(VARCHAR(10), CR.FECHAVCTO,103) AS CAMPO4, CR.IMPORTE AS CAMPO5, " & _
                           "CR.COTIZACION1 AS CAMPO6, CR.CODMONEDA AS CAMPO7, " & _
                           "ISNULL((SELECT RTRIM(M.NUMMONEDA)+'.'  FROM MONEDA M WHERE M.CODMONEDA = CR.CODMONEDA), '') AS CAMPO8 " & _
                           "FROM CHEQUERECIBIDO CR, BANCO B, TIPOFORMACOBRO TFC " & _
                           "WHERE CR.CODEMPRESA = " & empCodigo & _
                           " AND CR.CODBANCO = B.CODBANCO " & _
                           "AND CR.CODFORCOBRO = TFC.CODFORCOBRO " & _
                           "AND CR.CODCOBRANZA = " & dr.Item("CODCOBRANZA")
                    ' Card payments: card type in CAMPO2 and card number in CAMPO3. In this branch
                    ' the company filter is applied to TIPOTARJETA, not to the card row.
                    sql += " UNION ALL " & _
                           "SELECT  0 AS BAN, CR.CODCOBRANZA AS CAMPO0,RTRIM(TFC.DESFORCOBRO) AS CAMPO1, RTRIM(B.DESTARJETA) AS CAMPO2, RTRIM(CR.NUMTARJETA) AS CAMPO3, '' AS CAMPO4, CR.IMPORTE AS CAMPO5, " & _
                           " CR.COTIZACION1 AS CAMPO6, CR.CODMONEDA AS CAMPO7, " & _
                           "ISNULL((SELECT RTRIM(M.NUMMONEDA)+'.'  FROM MONEDA M WHERE M.CODMONEDA = CR.CODMONEDA), '') AS CAMPO8 " & _
                           "FROM TARJETA CR, TIPOTARJETA B, TIPOFORMACOBRO TFC " & _
                           "WHERE B.CODEMPRESA = " & empCodigo & _
                           " AND CR.CODTARJETA = B.CODTARJETA " & _
                           "AND CR.CODFORCOBRO = TFC.CODFORCOBRO " & _
                           "AND CR.CODCOBRANZA = " & dr.Item("CODCOBRANZA")
                    ' Credit notes used as payment, with the note number in CAMPO3. The company
                    ' filter sits on TIPOFORMACOBRO.
                    sql += " UNION ALL " & _
                           "SELECT  0 AS BAN, CR.CODCOBRANZA AS CAMPO0, RTRIM(TFC.DESFORCOBRO) AS CAMPO1, '' AS CAMPO2, RTRIM(CR.NUMNOTACREDITO) AS CAMPO3, '' AS CAMPO4, CR.IMPORTE AS CAMPO5, CR.COTIZACION1 AS CAMPO6, " & _
                           "CR.CODMONEDA AS CAMPO7, " & _
                           "ISNULL((SELECT RTRIM(M.NUMMONEDA)+'.'  FROM MONEDA M WHERE M.CODMONEDA = CR.CODMONEDA), '') AS CAMPO8 " & _
                           "FROM NOTACREDITO CR, " & _
                           " TIPOFORMACOBRO TFC " & _
                           "WHERE TFC.CODEMPRESA = " & empCodigo & _
                           " AND CR.CODFORCOBRO = TFC.CODFORCOBRO " & _
                           "AND CR.CODCOBRANZA = " & dr.Item("CODCOBRANZA")
                    ' Amounts recorded in DEFINIDOS for the collection's payment form and
                    ' currency, with their description in CAMPO2.
                    sql += " UNION ALL SELECT 0 AS BAN, C.CODCOBRANZA AS CAMPO0, RTRIM(TFC.DESFORCOBRO) AS CAMPO1, RTRIM(D.DESDEFINIDO) AS CAMPO2, '' AS CAMPO3, '' AS CAMPO4, D.IMPORTE AS CAMPO5, C.COTIZACION1 AS CAMPO6, C.CODMONEDA AS CAMPO7, " & _
                           "ISNULL((SELECT RTRIM(M.NUMMONEDA)+'.'  FROM MONEDA M WHERE M.CODMONEDA = C.CODMONEDA), '') AS CAMPO8 " & _
                           "FROM COBRANZAS C, TIPOFORMACOBRO TFC, DEFINIDOS D " & _
                           "WHERE C.CODEMPRESA = " & empCodigo & _
                           " AND C.CODFORCOBRO = TFC.CODFORCOBRO " & _
                           "AND C.CODFORCOBRO = D.CODFORCOBRO " & _
                           "AND C.MON_CODMONEDA = D.CODMONEDA " & _
                           "AND C.CODCOBRANZA = D.CODCOBRANZA " & _
                           "AND C.CODCOBRANZA = " & dr.Item("CODCOBRANZA")
                    ' This is the only branch with BAN = 1. It returns the sales settled by this
                    ' collection through FACTURAAFECTADA: voucher type in CAMPO1, sale number in
                    ' CAMPO2, sale date in CAMPO4, settled amount in CAMPO5 and the sale's rate in
                    ' CAMPO6.
                    sql += " UNION ALL SELECT 1 AS BAN, C.CODCOBRANZA AS CAMPO0, " & _
                           "RTRIM(TC.NUMTIPOCOMPRO) AS CAMPO1, CAST(RTRIM(V.NUMVENTA) AS VARCHAR(25)) AS CAMPO2, '' AS CAMPO3, CONVERT(VARCHAR(10), V.FECHAVENTA,103) AS CAMPO4, FA.IMPORTE " & _
                           " AS CAMPO5, V.COTIZACION1 AS CAMPO6, C.CODMONEDA AS CAMPO7, " & _
                           "ISNULL((SELECT RTRIM(M.NUMMONEDA)+'.'  FROM MONEDA M WHERE M.CODMONEDA = C.CODMONEDA), '') AS CAMPO8 " & _
                           "FROM  COBRANZAS C," & _
                           " TIPOCOMPROBANTE TC," & _
                           " FACTURAAFECTADA FA," & _
                           " VENTAS V" & _
                           " WHERE C.CODEMPRESA = " & empCodigo & _
                           " AND C.CODCOBRANZA = FA.CODCOBRANZA" & _
                           " AND C.CODFORCOBRO = FA.CODFORCOBRO" & _
                           " AND FA.CODVENTA = V.CODVENTA" & _
                           " AND V.CODCOMPROBANTE = TC.CODCOMPROBANTE" & _
                           " AND FA.CODCOBRANZA = " & dr.Item("CODCOBRANZA") & " "

                    ' sqlc1 is passed to ser.Abrir on every master row, but to ser.Cerrar only in
                    ' the outer Finally.
                    ser.Abrir(sqlc1)
                    cmd1.Connection = sqlc1
                    cmd1.CommandText = sql

                    ' dr1 has to be closed after each collection, as it is after the inner Try,
                    ' before cmd1 can run again on sqlc1 for the next master row.
                    dr1 = cmd1.ExecuteReader
                    Try


                        ' Each detail row becomes its own Detalle row, so the master fields are
                        ' copied every time. A collection with two cash lines and one invoice
                        ' produces three Detalle rows, each repeating the same collector, client
                        ' and receipt amount.
                        Do While dr1.Read
                            row = ds.Tables("Detalle").NewRow
                            row.Item("Campo7") = dr.Item("NUMCOBRADOR")
                            row.Item("Campo18") = dr.Item("COBRADOR")
                            row.Item("Campo13") = dr.Item("FECHACREDITO")
                            row.Item("Campo14") = dr.Item("TIPOCREDITO")
                            row.Item("Campo5") = dr.Item("CODCOBRANZA")
                            row.Item("Campo15") = dr.Item("NROCREDITO")
                            row.Item("Campo16") = dr.Item("CLIENTE")
                            row.Item("Campo17") = dr.Item("ZONA")
                            ' If the receipt currency equals codMoneda, the raw receipt amount is
                            ' used. Otherwise the converted amount is divided by cotizacion and
                            ' rounded to CanDecimales. For example, 1000 received at a rate of 40
                            ' gives 40000; with cotizacion 20 and CanDecimales 2, both Numero5 and
                            ' Numero4 become 2000.00.
                            If codMoneda = dr.Item("CODMONEDA") Then
                                row("Numero5") = dr.Item("IMPORTERECIBO")
                                row("Numero4") = dr.Item("IMPORTERECIBO")
                            Else
                                row("Numero5") = Math.Round(dr.Item("IMPORTERECIBOINFORME") / cotizacion, CanDecimales)
                                row("Numero4") = Math.Round(dr.Item("IMPORTERECIBOINFORME") / cotizacion, CanDecimales)
                            End If
                            ' BAN 0 fills the payment-side columns Campo1 to Campo3, Campo10,
                            ' Campo11 and Numero1. BAN 1 fills the invoice-side columns Campo6,
                            ' Campo8, Campo9, Campo12, Numero2 and Numero3. On any row, the other
                            ' side's columns keep their defaults.
                            Select Case dr1.Item("BAN")
                                Case 0
                                    row.Item("Campo1") = dr1.Item("CAMPO1")
                                    row.Item("Campo2") = dr1.Item("CAMPO2")
                                    row.Item("Campo3") = dr1.Item("CAMPO3")
                                    row.Item("Campo10") = dr1.Item("CAMPO4")
                                    row.Item("Campo11") = dr1.Item("CAMPO8")
                                    row.Item("Numero1") = dr1.Item("CAMPO5")
                                Case 1
                                    row.Item("Campo6") = dr1.Item("CAMPO1")
                                    row.Item("Campo8") = dr1.Item("CAMPO2")
                                    row.Item("Campo9") = dr1.Item("CAMPO4")
                                    row.Item("Campo12") = dr1.Item("CAMPO8")
                                    row.Item("Numero2") = dr1.Item("CAMPO5")
                                    row.Item("Numero3") = dr1.Item("CAMPO6")
                            End Select
                            ds.Tables("Detalle").Rows.Add(row)
                        Loop
                    Catch exc As Exception
                        ' An error while reading one collection's details is shown to the user,
                        ' then dr1 is closed and the loop continues with the next collection. An
                        ' exception thrown by ExecuteReader itself falls outside this block and
                        ' ends the whole master loop through the outer handler.
                        MsgBox(exc.Message)
                    End Try
                    dr1.Close()
                Loop
            Catch exc As Exception
                MsgBox(exc.Message)
            Finally
                ' Closing dr in Finally releases the master reader before the header row is built,
                ' even when the loop failed.
                dr.Close()
            End Try


            ' A single Cabecera row is added after all details. It holds the company name, the
            ' currency description and the filter values exactly as the caller passed them.
            row = ds.Tables("Cabecera").NewRow
            row.Item("Campo1") = Me.empDescripcion
            row.Item("Campo7") = moneda_descripcion
            row.Item("Campo2") = cliente_desde
            row.Item("Campo16") = cliente_descripcion_desde
            row.Item("Campo3") = cliente_hasta
            If cliente_hasta.Trim = "" Then
                row.Item("Campo17") = "Todos"
            Else
                row.Item("Campo17") = cliente_descripcion_hasta
            End If
            row.Item("Campo4") = cobrador_desde
            row.Item("Campo18") = cobrador_descripcion_desde
            row.Item("Campo5") = cobrador_hasta
            If cobrador_hasta.Trim = "" Then
                row.Item("Campo19") = "Todos"
            Else
                row.Item("Campo19") = cobrador_descripcion_hasta
            End If
            row.Item("Campo14") = fecha_desde
            If fecha_hasta.Trim = "" Then
                row.Item("Campo6") = "Todos"
            Else
                row.Item("Campo6") = fecha_hasta
            End If

            row.Item("Campo9") = desdeFechaProceso
            row.Item("Campo10") = hastaFechaProceso
            ds.Tables("Cabecera").Rows.Add(row)
        Catch exc As Exception
            MsgBox(exc.Message)
        Finally
            ' Both connections are handed to ser.Cerrar here on every exit path, including when
            ' the loop never reached sqlc1.
            ser.Cerrar(sqlc)
            ser.Cerrar(sqlc1)
        End Try
        Return ds
    End Function
#End Region
#Region "Informe de Tipo de Formas de Cobro"
    ''' <summary>
    ''' Lists the company's payment forms: each TIPOFORMACOBRO row becomes a Detalle row with its
    ''' code in Campo1 and its description in Campo2, and a single Cabecera row carries the company
    ''' name.
    ''' </summary>
    Public Function InfTipoFormaCobro() As DataSet
        ds.Clear()
        sql = "SELECT RTRIM(V.NUMFORCOBRO) AS NUMFORCOBRO, RTRIM(V.DESFORCOBRO) AS DESFORCOBRO, " & _
                    " RTRIM(V.FECGRA) AS FECGRA " & _
                    " FROM TIPOFORMACOBRO V " & _
                    " WHERE V.CODEMPRESA = " & Me.empCodigo & " "
        Try
            ' As in the other reports, ds is cleared and then reloaded from direccion before rows
            ' are added, so it holds only this report's rows.
            ds.ReadXml(direccion)
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            While dr.Read
                row = ds.Tables("Detalle").NewRow
                row.Item("Campo1") = dr.Item("NUMFORCOBRO")
                row.Item("Campo2") = dr.Item("DESFORCOBRO")
                ds.Tables("Detalle").Rows.Add(row)
            End While
            row = ds.Tables("Cabecera").NewRow
            row.Item("Campo1") = Me.empDescripcion
            ds.Tables("Cabecera").Rows.Add(row)
        Catch exc As Exception
            ' The message begins with an "Error" line. ds is returned with whatever rows were
            ' added before the failure.
            MsgBox("Error" & vbCrLf & exc.Message)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return ds
    End Function
#End Region
#Region "Informe de Ciudad"
    ''' <summary>
    ''' Lists cities together with their department, filtered by the department's company. tipo 1
    ''' sorts by the zero-padded numbers so numeric codes order numerically; any other value sorts
    ''' by the raw codes as text. For example, codes '2' and '10' pad to '00002' and '00010', so
    ''' tipo 1 lists 2 first, while text order lists '10' first.
    ''' </summary>
    Public Function infCiudad(ByVal tipo As Byte) As DataSet
        ds.Clear()
        sql = ""
        ' The padded NUMERO and DEPARTAMENTO columns only drive ORDER BY. The Detalle rows receive
        ' the unpadded CODIGO.
        sql += "SELECT REPLICATE('0',5-LEN(RTRIM(C.NUMCIUDAD)))+LTRIM(RTRIM(C.NUMCIUDAD)) AS NUMERO, RTRIM(C.NUMCIUDAD) AS CODIGO, RTRIM(C.DESCIUDAD) AS DESCRIPCION, " & _
                "REPLICATE('0',5-LEN(RTRIM(D.NUMDEPARTAMENTO)))+LTRIM(RTRIM(D.NUMDEPARTAMENTO)) AS DEPARTAMENTO, RTRIM(D.NUMDEPARTAMENTO) AS CODIGODEPARTAMENTO, RTRIM(D.DESDEPARTAMENTO) AS DESDEPARTAMENTO " & _
                "FROM CIUDAD C INNER JOIN DEPARTAMENTO D ON C.CODDEPARTAMENTO = D.CODDEPARTAMENTO " & _
                "WHERE D.CODEMPRESA = " & Me.empCodigo & " " & _
                "ORDER BY "

        ' ORDER BY refers to the SELECT aliases, which SQL Server accepts. With tipo 1, cities are
        ' grouped by department number first and then by their own number.
        If tipo = 1 Then
            sql += " DEPARTAMENTO, NUMERO"
        Else
            sql += " CODIGODEPARTAMENTO, CODIGO"
        End If

        Try
            ds.ReadXml(direccion)
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql

            dr = cmd.ExecuteReader
            While dr.Read
                row = ds.Tables("Detalle").NewRow
                row.Item("Campo1") = dr.Item("CODIGO")
                ' Campo2 holds the city description and Campo3 the department description. The
                ' department code is selected but not placed in the row.
                row.Item("Campo3") = dr.Item("DESDEPARTAMENTO")
                row.Item("Campo2") = dr.Item("DESCRIPCION")
                ds.Tables("Detalle").Rows.Add(row)
            End While
            row = ds.Tables("Cabecera").NewRow
            row.Item("Campo1") = Me.empDescripcion
            ds.Tables("Cabecera").Rows.Add(row)
        Catch exc As Exception
            ' exc.ToString shows the exception type and stack trace along with the message, unlike
            ' the shorter messages in the first two reports.
            MsgBox(exc.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return ds
    End Function
#End Region

#Region "Informe de Pais"
    ''' <summary>
    ''' Lists the company's countries, one Detalle row each with code and description. tipo 1 orders
    ''' by the five-character zero-padded code and any other value by the trimmed code as text.
    ''' </summary>
    Public Function infPais(ByVal tipo As Byte) As DataSet
        ds.Clear()
        sql = ""
        sql += "SELECT REPLICATE('0',5-LEN(RTRIM(NUMPAIS)))+LTRIM(RTRIM(NUMPAIS)) AS NUMERO, RTRIM(NUMPAIS) AS CODIGO, RTRIM(DESPAIS) AS DESCRIPCION " & _
                "FROM PAIS " & _
                "WHERE CODEMPRESA = " & Me.empCodigo & " " & _
                "ORDER BY "

        If tipo = 1 Then
            sql += " NUMERO"
        Else
            sql += " CODIGO"
        End If


        Try
            ds.ReadXml(direccion)
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql

            dr = cmd.ExecuteReader
            While dr.Read
                row = ds.Tables("Detalle").NewRow
                ' Only the unpadded code and the description reach Detalle; NUMERO exists only for
                ' sorting.
                row.Item("Campo1") = dr.Item("CODIGO")
                row.Item("Campo2") = dr.Item("DESCRIPCION")
                ds.Tables("Detalle").Rows.Add(row)
            End While
            row = ds.Tables("Cabecera").NewRow
            row.Item("Campo1") = Me.empDescripcion
            ds.Tables("Cabecera").Rows.Add(row)
        Catch exc As Exception
            MsgBox(exc.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return ds
    End Function
#End Region

#Region "Informe de Departamento"
    ''' <summary>
    ''' Lists departments joined to their country, filtered by the department's company. tipo 1
    ''' sorts by the padded country number and then the padded department number; otherwise both
    ''' sorts use the raw codes as text.
    ''' </summary>
    Public Function infDepartamento(ByVal tipo As Byte) As DataSet
        ds.Clear()
        sql = ""
        sql += "SELECT REPLICATE('0',5-LEN(RTRIM(D.NUMDEPARTAMENTO)))+LTRIM(RTRIM(D.NUMDEPARTAMENTO)) AS NUMERO, RTRIM(D.NUMDEPARTAMENTO) AS CODIGO, RTRIM(D.DESDEPARTAMENTO) AS DESCRIPCION, " & _
                "REPLICATE('0',5-LEN(RTRIM(P.NUMPAIS)))+LTRIM(RTRIM(P.NUMPAIS)) AS PAIS, RTRIM(P.NUMPAIS) AS CODIGOPAIS, RTRIM(P.DESPAIS) AS DESPAIS " & _
                "FROM DEPARTAMENTO D INNER JOIN PAIS P ON D.CODPAIS = P.CODPAIS " & _
                "WHERE D.CODEMPRESA = " & Me.empCodigo & " " & _
                "ORDER BY "

        If tipo = 1 Then
            sql += " PAIS, NUMERO"
        Else
            sql += " CODIGOPAIS, CODIGO"
        End If

        Try
            ds.ReadXml(direccion)
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql

            dr = cmd.ExecuteReader
            While dr.Read
                row = ds.Tables("Detalle").NewRow
                row.Item("Campo1") = dr.Item("CODIGO")
                ' Campo3 receives the country description, matching the way infCiudad places the
                ' parent description in Campo3.
                row.Item("Campo3") = dr.Item("DESPAIS")
                row.Item("Campo2") = dr.Item("DESCRIPCION")
                ds.Tables("Detalle").Rows.Add(row)
            End While
            row = ds.Tables("Cabecera").NewRow
            row.Item("Campo1") = Me.empDescripcion
            ds.Tables("Cabecera").Rows.Add(row)
        Catch exc As Exception
            MsgBox(exc.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        ' Callers get the same shared ds instance that every other report in this class fills, so
        ' a later report call clears these rows.
        Return ds
    End Function
#End Region

End Class
