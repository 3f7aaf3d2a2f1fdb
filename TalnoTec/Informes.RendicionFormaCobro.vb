Imports Funcion.cFunciones
Imports TicketCS
Partial Public Class Informes


    ''' <summary>
    ''' Informe que muestra las rendiciones de cobranzas por forma de cobro
    ''' </summary>
    ''' <param name="moneda_informe">Codigo de moneda en que se va a imprimir el informe</param>
    ''' <param name="moneda_descripcion">descripcion de la moneda en que va a mostrar el informe</param>
    ''' <param name="cotizacion">cotizacion de la moneda especificada para el informe</param>
    ''' <param name="CanDecimales">Cantidad de decimales especificados para la moneda del informe</param>
    ''' <param name="cliente_desde">Codigo del desde cliente para filtrar el informe</param>
    ''' <param name="cliente_descripcion_desde">Descripcion del desde cliente para filtrar el informe</param>
    ''' <param name="cliente_hasta">Codigo del hasta cliente para filtrar el informe</param>
    ''' <param name="cliente_descripcion_hasta">Descripcion del hasta cliente para filtrar el informe</param>
    ''' <param name="cobrador_desde">Codigo del desde cobrador para filtrar el informe</param>
    ''' <param name="cobrador_descripcion_desde">Descripcion del desde cobrador para filtrar el informe</param>
    ''' <param name="cobrador_hasta">Codigo del hasta cobrador para filtrar el informe</param>
    ''' <param name="cobrador_descripcion_hasta">Descripcion del hasta cobrador para filtrar el informe</param>
    ''' <param name="fecha_desde">Fecha desde para filtrar el informe</param>
    ''' <param name="fecha_hasta">Fecha hasta para filtrar el informe</param>
    ''' <param name="condiciones">Condicion para filtrar el informe</param>
    ''' <param name="orden">Orden en que se van a clasificar los datos del informe</param>
    ''' <param name="desdeFechaProceso">Fecha de proceso desde la cual se va a filtrar el informe</param>
    ''' <param name="hastaFechaProceso">Fecha de proceso hasta la cual se va a filtrar el informe</param>
    ''' <returns>Un DataSet con los datos a imprimir en el informe</returns>
    Public Function InfRendicionCobranzasFormaCobro(ByVal moneda_informe As Long, ByVal moneda_descripcion As String, _
            ByVal cotizacion As Decimal, ByVal CanDecimales As Integer, ByVal cliente_desde As String, _
            ByVal cliente_descripcion_desde As String, ByVal cliente_hasta As String, ByVal cliente_descripcion_hasta As String, _
            ByVal cobrador_desde As String, ByVal cobrador_descripcion_desde As String, ByVal cobrador_hasta As String, _
            ByVal cobrador_descripcion_hasta As String, ByVal fecha_desde As String, ByVal fecha_hasta As String, ByVal codMoneda As Long, Optional ByVal condiciones As String = "", Optional ByVal orden As String = "", Optional ByVal desdeFechaProceso As String = "", Optional ByVal hastaFechaProceso As String = "") As DataSet
        ' Every report method in this class fills the same ds, so clearing it first drops rows
        ' left by an earlier report. This call sits outside the Try, so a failure here reaches the
        ' caller instead of a MsgBox.
        ds.Clear()
        Try
            sql = ""
            ' Produces one row per cobrador and collection date, and counts only cobranzas that
            ' have at least one CAJAFACTURASCREDITO row. NUMCOBRADORORDEN pads the cobrador number
            ' with leading zeros to ten characters so that text sorting follows numeric order: '7'
            ' becomes '0000000007' and sorts before '0000000012'. IMPORTERECIBO takes each amount
            ' times COTIZACION1 divided by COTIZACION1MR. IMPORTERECIBOINFORME keeps IMPORTECOBRO
            ' times COTIZACION1, to be divided later by the report rate. FECHACREDITO is the date
            ' as dd/mm/yyyy text (style 103).
            sql = "SELECT MAX(C.CODCOBRADOR) AS CODCOBRADOR, " _
                & "MAX(CB.NUMCOBRADOR) AS NUMCOBRADOR, " _
                & "REPLICATE('0',10-LEN(MAX(CB.NUMCOBRADOR)))+LTRIM(RTRIM(MAX(CB.NUMCOBRADOR))) AS NUMCOBRADORORDEN, " _
                & "MAX(RTRIM(CB.NUMCOBRADOR)) AS NUMCOBRADOR, " _
                & "MAX(RTRIM(CB.DESCOBRADOR)) AS COBRADOR, " _
                & "MAX(CONVERT(VARCHAR(10), C.FECHACOBRO,103)) AS FECHACREDITO, " _
                & "SUM(C.IMPORTECOBRO * C.COTIZACION1 / C.COTIZACION1MR) AS IMPORTERECIBO, " _
                & "SUM(C.IMPORTECOBRO * C.COTIZACION1) AS IMPORTERECIBOINFORME, " _
                & "MAX(C.MONEDARECIBO) AS CODMONEDA " _
    & "FROM COBRANZAS C, SUCURSAL S, COBRADOR CB, CLIENTES CL, ZONA Z " _
    & "WHERE C.CODSUCURSAL = S.CODSUCURSAL " _
    & "AND C.CODCOBRADOR = CB.CODCOBRADOR " _
    & "AND C.CODCLIENTE = CL.CODCLIENTE " _
    & "AND CL.CODZONA = Z.CODZONA " _
    & "AND C.CODEMPRESA = " & empCodigo _
    & " AND (SELECT COUNT(CFC.CODCOBRANZA) FROM CAJAFACTURASCREDITO CFC WHERE CFC.CODCOBRANZA = C.CODCOBRANZA) > 0 "

            ' condiciones is pasted straight after the WHERE clause, so it must be empty or start
            ' with AND. orden is appended after the fixed sort keys, so it must be a column list
            ' without a leading comma. Both branches sort by the padded cobrador number and then
            ' the date, so detail rows come out grouped per cobrador and day.
            If orden.Trim <> "" Then
                sql = sql & condiciones & " GROUP BY C.CODCOBRADOR, C.FECHACOBRO ORDER BY NUMCOBRADORORDEN, C.FECHACOBRO, " & orden
            Else
                sql = sql & condiciones & " GROUP BY C.CODCOBRADOR, C.FECHACOBRO ORDER BY NUMCOBRADORORDEN, C.FECHACOBRO "
            End If
            ' After the Clear, direccion is read into ds. The Detalle and Cabecera tables used
            ' below must be present once it is read.
            ds.ReadXml(direccion)
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            ' The reader dr stays open on sqlc for the whole outer loop, one iteration per
            ' cobrador and date group.
            dr = cmd.ExecuteReader
            Try
                While dr.Read
                    sql = ""
                    ' For one cobrador and date, the detail query stacks six kinds of line, told
                    ' apart by ORDEN: 1 is the cash total per forma de cobro (NUMFORCOBRO 'EFE'),
                    ' 2 is the cash broken down by bill, 3 is cheques with bank, number and due
                    ' date, 4 is cards with type and number, 5 is credit notes with their number,
                    ' and 6 is DEFINIDOS entries with their description. Bill lines carry count,
                    ' face value and subtotal as text and set CAMPO5 to 0, so they add nothing to
                    ' Numero1. CAMPO8 is the currency number plus a dot, or empty when MONEDA has
                    ' no match. The whole union is sorted by date and then ORDEN.
                    sql = "SELECT 1 AS ORDEN, 0 AS BAN, MAX(C.FECHACOBRO) AS CAMPO0, " _
    & "MAX(RTRIM(TFC.DESFORCOBRO)) AS CAMPO1, '' AS CAMPO2, '' AS CAMPO3, '' AS CAMPO4, " _
    & "SUM(C.IMPORTECOBRO) AS CAMPO5, MAX(C.COTIZACION1) AS CAMPO6, MAX(C.CODMONEDA) AS CAMPO7, " _
    & "ISNULL((SELECT RTRIM(M.NUMMONEDA)+'.' " _
    & " FROM MONEDA M WHERE M.CODMONEDA = MAX(C.CODMONEDA)), '') AS CAMPO8 " _
    & "FROM COBRANZAS C, TIPOFORMACOBRO TFC " _
    & "WHERE C.CODEMPRESA = " & empCodigo _
    & " AND C.CODFORCOBRO = TFC.CODFORCOBRO " _
    & "AND TFC.NUMFORCOBRO = 'EFE' " _
            & "AND C.FECHACOBRO = CONVERT(DATETIME, @FECHACREDITO, 103) " _
            & "AND C.CODCOBRADOR = @CODCOBRADOR" _
& " GROUP BY TFC.CODFORCOBRO " _
& "UNION ALL " _
& " SELECT 2 AS ORDEN, 0 AS BAN, MAX(C.FECHACOBRO) AS CAMPO0, " _
& "MAX(RTRIM(B.DESBILLETE)) AS CAMPO1, LTRIM(STR(SUM(DBDD.CANTIDAD), 10, 0)) AS CAMPO2, LTRIM(STR(MAX(DBDD.IMPORTE), 20, 2)) AS CAMPO3, " _
& "LTRIM(STR((SUM(DBDD.CANTIDAD * DBDD.IMPORTE)), 20, 2)) AS CAMPO4, " _
& " 0 AS CAMPO5, MAX(C.COTIZACION1) AS CAMPO6, MAX(DBDD.CODMONEDA) AS CAMPO7, " _
& " ISNULL((SELECT RTRIM(M.NUMMONEDA)+'.' " _
& " FROM MONEDA M WHERE M.CODMONEDA = MAX(C.CODMONEDA)), '') AS CAMPO8 " _
& " FROM COBRANZAS C, TIPOFORMACOBRO TFC, " _
& " DESGLOSEBILLETE DB, DESGLOSEBILLETEDETALLE DBD, DESGLOSEBILLETEDET DBDD, BILLETES B " _
& " WHERE C.CODEMPRESA = " & empCodigo _
& "  AND C.CODFORCOBRO = TFC.CODFORCOBRO " _
& " AND TFC.NUMFORCOBRO = 'EFE' " _
& " AND C.FECHACOBRO = CONVERT(DATETIME, @FECHACREDITO, 103) " _
& " AND C.CODCOBRADOR = @CODCOBRADOR" _
& "  AND DB.CODCOBRANZA = C.CODCOBRANZA " _
& " AND DB.MON_CODMONEDA = C.MON_CODMONEDA " _
& " AND DB.CODFORCOBRO = C.CODFORCOBRO " _
& " AND DBD.CODDESGLOSE = DB.CODDESGLOSE " _
& " AND DBDD.CODDESGLOSE = DBD.CODDESGLOSE " _
& " AND DBDD.CODMONEDA= DBD.CODMONEDA " _
& " AND B.CODBILLETE = DBDD.CODBILLETE " _
& " GROUP BY B.CODBILLETE " _
& "UNION ALL " _
& " SELECT 3 AS ORDEN, 0 AS BAN, C.FECHACOBRO AS CAMPO0, " _
& "RTRIM(TFC.DESFORCOBRO) AS CAMPO1, RTRIM(B.DESBANCO) AS CAMPO2, RTRIM(CR.NUMCHEQUE) AS CAMPO3, " _
& "CONVERT(VARCHAR(10), CR.FECHAVCTO,103) AS CAMPO4, " _
& "CR.IMPORTE AS CAMPO5, CR.COTIZACION1 AS CAMPO6, CR.CODMONEDA AS CAMPO7, " _
& "ISNULL((SELECT RTRIM(M.NUMMONEDA)+'.' " _
& " FROM MONEDA M WHERE M.CODMONEDA = CR.CODMONEDA), '') AS CAMPO8 " _
    & "FROM CHEQUERECIBIDO CR, BANCO B, TIPOFORMACOBRO TFC, COBRANZAS C " _
    & "WHERE CR.CODEMPRESA = " & empCodigo _
    & " AND CR.CODBANCO = B.CODBANCO " _
    & "AND CR.CODFORCOBRO = TFC.CODFORCOBRO " _
    & "AND C.CODCOBRANZA = CR.CODCOBRANZA " _
    & "AND C.MON_CODMONEDA = CR.COB_CODMONEDA " _
    & "AND C.CODFORCOBRO = CR.CODFORCOBRO " _
            & "AND C.FECHACOBRO = CONVERT(DATETIME, @FECHACREDITO, 103) " _
            & "AND C.CODCOBRADOR = @CODCOBRADOR" _
& " UNION ALL SELECT 4 AS ORDEN, 0 AS BAN, C.FECHACOBRO AS CAMPO0," _
& "RTRIM(TFC.DESFORCOBRO) AS CAMPO1, RTRIM(B.DESTARJETA) AS CAMPO2, RTRIM(CR.NUMTARJETA) AS CAMPO3, '' AS CAMPO4, " _
& "CR.IMPORTE AS CAMPO5, " _
& " CR.COTIZACION1 AS CAMPO6, CR.CODMONEDA AS CAMPO7, " _
& "ISNULL((SELECT RTRIM(M.NUMMONEDA)+'.' " _
& " FROM MONEDA M WHERE M.CODMONEDA = CR.CODMONEDA), '') AS CAMPO8 " _
& "FROM TARJETA CR, TIPOTARJETA B, TIPOFORMACOBRO TFC, COBRANZAS C " _
& "WHERE B.CODEMPRESA = " & empCodigo _
& " AND CR.CODTARJETA = B.CODTARJETA " _
& "AND CR.CODFORCOBRO = TFC.CODFORCOBRO " _
& "AND C.CODCOBRANZA = CR.CODCOBRANZA " _
& "AND C.MON_CODMONEDA = CR.CODMONEDA " _
& "AND C.CODFORCOBRO = CR.CODFORCOBRO " _
& "AND C.FECHACOBRO = CONVERT(DATETIME, @FECHACREDITO, 103) " _
& "AND C.CODCOBRADOR = @CODCOBRADOR" _
& " UNION ALL SELECT 5 AS ORDEN, 0 AS BAN, C.FECHACOBRO AS CAMPO0, " _
& "RTRIM(TFC.DESFORCOBRO) AS CAMPO1, '' AS CAMPO2, RTRIM(CR.NUMNOTACREDITO) AS CAMPO3, '' AS CAMPO4, " _
& "CR.IMPORTE AS CAMPO5, " _
& "CR.COTIZACION1 AS CAMPO6, CR.CODMONEDA AS CAMPO7, " _
& "ISNULL((SELECT RTRIM(M.NUMMONEDA)+'.' " _
& " FROM MONEDA M WHERE M.CODMONEDA = CR.CODMONEDA), '') AS CAMPO8 " _
& "FROM NOTACREDITO CR,  TIPOFORMACOBRO TFC, COBRANZAS C " _
& "WHERE TFC.CODEMPRESA = " & empCodigo _
& " AND CR.CODFORCOBRO = TFC.CODFORCOBRO " _
& "AND C.CODCOBRANZA = CR.CODCOBRANZA " _
& "AND C.MON_CODMONEDA = CR.CODMONEDA " _
& "AND C.CODFORCOBRO = CR.CODFORCOBRO " _
& "AND C.FECHACOBRO = CONVERT(DATETIME, @FECHACREDITO, 103) " _
& "AND C.CODCOBRADOR = @CODCOBRADOR" _
& " UNION ALL SELECT 6 AS ORDEN, 0 AS BAN, C.FECHACOBRO AS CAMPO0, " _
& "RTRIM(TFC.DESFORCOBRO) AS CAMPO1, RTRIM(D.DESDEFINIDO) AS CAMPO2, '' AS CAMPO3, '' AS CAMPO4, " _
& "D.IMPORTE AS CAMPO5, " _
& "C.COTIZACION1 AS CAMPO6, C.CODMONEDA AS CAMPO7, " _
& "ISNULL((SELECT RTRIM(M.NUMMONEDA)+'.' " _
& " FROM MONEDA M WHERE M.CODMONEDA = C.CODMONEDA), '') AS CAMPO8 " _
& "FROM COBRANZAS C, TIPOFORMACOBRO TFC, DEFINIDOS D " _
& "WHERE C.CODEMPRESA = " & empCodigo _
& " AND C.CODFORCOBRO = TFC.CODFORCOBRO " _
& "AND C.CODFORCOBRO = D.CODFORCOBRO " _
& "AND C.MON_CODMONEDA = D.CODMONEDA " _
& "AND C.CODCOBRANZA = D.CODCOBRANZA " _
& "AND C.FECHACOBRO = CONVERT(DATETIME, @FECHACREDITO, 103) " _
& "AND C.CODCOBRADOR = @CODCOBRADOR" _
& " ORDER BY CAMPO0, ORDEN"

                    ' The outer reader dr is still open on sqlc, so the detail query runs through
                    ' a second connection, sqlc1, which is passed to ser.Abrir on every group.
                    ser.Abrir(sqlc1)
                    cmd1.Connection = sqlc1
                    cmd1.CommandText = sql
                    ' cmd1 is reused for every group, so the previous group's parameters must be
                    ' removed first. Adding @FECHACREDITO a second time would otherwise duplicate
                    ' the name and make the command fail.
                    cmd1.Parameters.Clear()
                    ' The values come from the current outer row, so each detail query covers
                    ' exactly one group. The date text goes back through CONVERT style 103, the
                    ' same style that produced it.
                    cmd1.Parameters.AddWithValue("@FECHACREDITO", dr.Item("FECHACREDITO"))
                    cmd1.Parameters.AddWithValue("@CODCOBRADOR", dr.Item("CODCOBRADOR"))
                    dr1 = cmd1.ExecuteReader
                    Try
                        While dr1.Read

                            ' Each detail line becomes its own Detalle row that repeats the
                            ' group's cobrador number, name and date.
                            row = ds.Tables("Detalle").NewRow()

                            row.Item("Campo7") = dr.Item("NUMCOBRADOR")

                            row.Item("Campo18") = dr.Item("COBRADOR")
                            row.Item("Campo13") = dr.Item("FECHACREDITO")
                            ' When codMoneda matches the group's MONEDARECIBO, IMPORTERECIBO is
                            ' used as it is. Otherwise IMPORTERECIBOINFORME is divided by
                            ' cotizacion and rounded to CanDecimales: for example, 1,500,000 /
                            ' 7,500 with 2 decimals gives 200.00. Numero5 and Numero4 get the same
                            ' value, repeated on every line of the group.
                            If codMoneda = dr.Item("CODMONEDA") Then
                                row.Item("Numero5") = dr.Item("IMPORTERECIBO")
                                row.Item("Numero4") = dr.Item("IMPORTERECIBO")
                            Else
                                row.Item("Numero5") = Math.Round(dr.Item("IMPORTERECIBOINFORME") / cotizacion, CanDecimales)
                                row.Item("Numero4") = Math.Round(dr.Item("IMPORTERECIBOINFORME") / cotizacion, CanDecimales)
                            End If
                            ' With BAN 0, the query's CAMPO1 to CAMPO4 and the currency prefix go
                            ' to Campo1, Campo2, Campo3, Campo10 and Campo11, and CAMPO5 becomes
                            ' Numero1. CAMPO6 and CAMPO7 are not copied in this case.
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
                        End While

                    Catch ex As Exception
                        ' A failure inside one group's detail is shown and the rest of that group
                        ' is skipped. dr1 is still closed, and the outer loop moves on to the next
                        ' group.
                        MsgBox(ex.Message)
                    End Try
                    dr1.Close()
                End While

            Catch ex As Exception
                ' A failure while walking the groups ends the loop. Exit Try then continues to the
                ' header block, so Cabecera is still filled and ds is returned with the detail
                ' rows added so far.
                MsgBox(ex.Message)
                Exit Try
            Finally
                ' dr is closed whether the loop ends normally or through the catch, so sqlc has no
                ' open reader while the header is built.
                dr.Close()
            End Try

            row = ds.Tables("Cabecera").NewRow()
            row.Item("Campo1") = empDescripcion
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

        Catch ex As Exception
            ' Any other failure, including reading direccion or running the grouped query, is
            ' shown and swallowed. ds is still returned with whatever rows were added before it.
            MsgBox(ex.Message)
            Exit Try
        Finally
            ' Both connections are passed to ser.Cerrar after success or failure, since the detail
            ' loop leaves sqlc1 for this point.
            ser.Cerrar(sqlc)
            ser.Cerrar(sqlc1)
        End Try
        Return ds
    End Function

End Class
