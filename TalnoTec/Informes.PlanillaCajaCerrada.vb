Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Partial Public Class Informes

#Region "INFORMES"

#Region "CAJA"

    ''' <summary>
    ''' Builds the statement for closed cash registers. Six SELECTs are joined by UNION ALL, and
    ''' each branch is tagged with an ORDEN from 1 to 5 and a section TITULO. Each row becomes a
    ''' Detalle row with its amount in the original currency (Numero1) and in the report currency
    ''' (Numero2), and one Cabecera row carries the header values. condiciones and
    ''' CONDICIONESAPERTURA are added to every branch, while CONDICIONESVENTA is added only to the
    ''' two VENTAS branches.
    ''' </summary>
    Public Function infPlanillaRendicionCajaCerrada(ByVal Caja As String, ByVal Fecha As String, ByVal fecha2 As String, _
                                          ByVal codMoneda As Long, ByVal moneda As String, ByVal cotizacion As String, ByVal canDecimales As Integer, _
                                          ByVal condiciones As String, ByVal NumTurnoDesde As String, ByVal NumturnoHasta As String, _
                                          ByVal desturno1 As String, ByVal desturno2 As String, ByVal numapertura As String, _
                                          ByVal CONDICIONESVENTA As String, ByVal CONDICIONESAPERTURA As String) As DataSet

        ' ds is shared by the report methods. Clearing it drops the rows of the previous report
        ' first.
        Me.ds.Clear()

        sql = ""

        ' The branches are: payments per CAJAFORMACOBRO entry, with card data when present (ORDEN
        ' 1); change given, negated under EFE, so 100000 paid with VUELTO 20000 nets 80000 (also
        ' ORDEN 1); credit sales with ESTADO 0 (ORDEN 2); sales with ESTADO 1 (ORDEN 3);
        ' CAJAINGRESOS with TIPOINGRESO 1 (ORDEN 4); and CAJAEGRESOS (ORDEN 5). Column names come
        ' from the first SELECT, so every branch must keep the same column count and order.
        ' condiciones and CONDICIONESAPERTURA must start with AND and may use only aliases present
        ' in all branches: C, CB, M, TU, CC, CA. CONDICIONESVENTA may also use V, CL and TC. The
        ' VENTAS branches reach CAJACIERRE through the user's collector and register, with no date
        ' condition. The final ORDER BY sorts the whole union by register, turn, closing and
        ' section.
        sql = " SELECT CC.NUMCIERRE AS NUMCIERRE, " _
            + " CONVERT(VARCHAR(10), CC.FECAPERTURA, 103) AS FECHAAPERTURA, " _
            + " CONVERT(VARCHAR(10), CC.FECCIERRE, 103) AS FECHACIERRE, " _
            + " CAST(CC.FECAPERTURA AS DATETIME) AS FECHAORDEN, " _
            + " C.NUMCAJA AS NUMCAJA, (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " _
            + " CI.FECINGRESO AS FECHAORDEN, " _
            + " 1 AS ORDEN, 'VENTAS POR FACTURA CONTADO' AS TITULO, " _
            + " RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO, RTRIM(TF.DESFORCOBRO) AS CONCEPTO, '' AS OBSERVACION, " _
            + " M.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " _
            + " CF.IMPORTE, (CF.IMPORTE * CF.COTIZACION1) AS IMPORTEINFORME, " _
            + " ISNULL(RTRIM(T.NUMTIPOTARJE), '') AS NUMTARJETA, ISNULL(RTRIM(DESTARJETA), '') AS TARJETA, " _
            + " RTRIM(TU.NUMTURNO) AS NUMTURNO, RTRIM(TU.DESTURNO) AS DESTURNO, TU.CODTURNO AS CODTURNO " _
            + "FROM CAJAINGRESOS CI INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " _
            + " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " _
            + " INNER JOIN CAJAFORMACOBRO CF ON CI.CODINGRESO = CF.CODINGRESO " _
            + " INNER JOIN TIPOFORMACOBRO TF ON CF.CODFORCOBRO = TF.CODFORCOBRO " _
            + " INNER JOIN MONEDA M ON CF.CODMONEDA = M.CODMONEDA " _
            + " INNER JOIN TURNO TU ON CI.CODTURNO = TU.CODTURNO " _
            + " INNER JOIN CAJACIERRE CC ON CC.NUMCIERRE = CI.NUMCIERRE " _
            + " LEFT OUTER JOIN CAJATARJETAS CJ ON CF.CODFORMACOBRO = CJ.CODFORMACOBRO AND CF.CODINGRESO = CJ.CODINGRESO " _
            + " LEFT OUTER JOIN TIPOTARJETA T ON CJ.CODTARJETA = T.CODTARJETA " _
            + " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA= CI.NUMAPERTURA " _
            + " WHERE CI.CODEMPRESA = " & empCodigo _
            & " " & condiciones & CONDICIONESAPERTURA _
            & " UNION ALL " _
            + " SELECT CC.NUMCIERRE AS NUMCIERRE, " _
            + " CONVERT(VARCHAR(10), CC.FECAPERTURA, 103) AS FECHAAPERTURA, " _
            + " CONVERT(VARCHAR(10), CC.FECCIERRE, 103) AS FECHACIERRE, " _
            + " CAST(CC.FECAPERTURA AS DATETIME) AS FECHAORDEN, " _
            + " C.NUMCAJA AS NUMCAJA, (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " _
            + " CI.FECINGRESO AS FECHAORDEN, " _
            + " 1 AS ORDEN, 'VENTAS POR FACTURA CONTADO' AS TITULO, " _
            + " 'EFE' NUMFORCOBRO, 'EFECTIVO' AS CONCEPTO, " _
            + " '' AS OBSERVACION, " _
            + " M.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " _
            + " -1 * CI.VUELTO AS IMPORTE, -1 * (CI.VUELTO * CI.COTIZACION1) AS IMPORTEINFORME, " _
            + " '' AS NUMTARJETA, '' AS TARJETA, " _
            + " RTRIM(TU.NUMTURNO) AS NUMTURNO, RTRIM(TU.DESTURNO) AS DESTURNO, TU.CODTURNO AS CODTURNO " _
            + "FROM CAJAINGRESOS CI INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " _
            + " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " _
            + " INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA " _
            + " INNER JOIN TURNO TU ON CI.CODTURNO = TU.CODTURNO " _
            + " INNER JOIN CAJACIERRE CC ON CC.NUMCIERRE = CI.NUMCIERRE " _
            + " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA= CI.NUMAPERTURA " _
            + " WHERE CI.CODEMPRESA = " & empCodigo _
            & " " & condiciones & CONDICIONESAPERTURA _
            & " AND CI.VUELTO IS NOT NULL " _
            + " AND CI.VUELTO > 0 " _
            + " UNION ALL " _
            + " SELECT CC.NUMCIERRE AS NUMCIERRE, " _
            + " CONVERT(VARCHAR(10), CC.FECAPERTURA, 103) AS FECHAAPERTURA, " _
            + " CONVERT(VARCHAR(10), CC.FECCIERRE, 103) AS FECHACIERRE, " _
            + " CAST(CC.FECAPERTURA AS DATETIME) AS FECHAORDEN, " _
            + " C.NUMCAJA AS NUMCAJA, (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " _
            + " V.FECHAVENTA AS FECHAORDEN, " _
            + " 2 AS ORDEN, 'VENTAS POR FACTURA CRÉDITO' AS TITULO, " _
            + " (RTRIM(TC.NUMTIPOCOMPRO) + ' ' + RTRIM(V.NUMVENTA)) NUMFORCOBRO, (RTRIM(TC.NUMTIPOCOMPRO) + ' ' + RTRIM(V.NUMVENTA)) + ' - ' + LTRIM(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CONCEPTO, " _
            + " '' AS OBSERVACION, " _
            + " M.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " _
            + " (V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) AS IMPORTE, " _
            + " ((V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) * V.COTIZACION1) AS IMPORTEINFORME, " _
            + " '' AS NUMTARJETA, '' AS TARJETA, " _
            + " RTRIM(TU.NUMTURNO) AS NUMTURNO, RTRIM(TU.DESTURNO) AS DESTURNO, TU.CODTURNO AS CODTURNO " _
            + "FROM VENTAS V INNER JOIN COBRADOR CB ON V.CODUSUARIO = CB.USUARIO " _
            + " INNER JOIN CAJA C ON C.CODCOBRADOR = CB.CODCOBRADOR " _
            + " INNER JOIN CAJACIERRE CC ON CC.NUMCAJA = C.NUMCAJA " _
            + " AND CC.CODCOBRADOR = CB.CODCOBRADOR " _
            + " /*AND V.FECHAVENTA BETWEEN CC.FECAPERTURA AND CC.FECCIERRE*/ " _
            + " INNER JOIN TURNO TU ON TU.CODTURNO = CC.CODTURNO " _
            + " INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA " _
            + " INNER JOIN CLIENTES CL ON V.CODCLIENTE = CL.CODCLIENTE " _
            + " INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE " _
            + " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA= V.NUMAPERTURA " _
            + " WHERE V.CODEMPRESA = " & empCodigo _
            & " " & condiciones & CONDICIONESVENTA & CONDICIONESAPERTURA _
            & " AND V.MODALIDADPAGO = 1 " _
            + " AND V.ESTADO = 0 " _
            + " UNION ALL " _
            + " SELECT CC.NUMCIERRE AS NUMCIERRE, " _
            + " CONVERT(VARCHAR(10), CC.FECAPERTURA, 103) AS FECHAAPERTURA, " _
            + " CONVERT(VARCHAR(10), CC.FECCIERRE, 103) AS FECHACIERRE, " _
            + " CAST(CC.FECAPERTURA AS DATETIME) AS FECHAORDEN, " _
            + " C.NUMCAJA AS NUMCAJA, (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " _
            + " V.FECHAVENTA AS FECHAORDEN, " _
            + " 3 AS ORDEN, 'FACTURAS ANULADAS' AS TITULO, " _
            + " (RTRIM(TC.NUMTIPOCOMPRO) + ' ' + RTRIM(V.NUMVENTA)) NUMFORCOBRO, (RTRIM(TC.NUMTIPOCOMPRO) + ' ' + RTRIM(V.NUMVENTA)) + ' - ' + LTRIM(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CONCEPTO, " _
            + " '' AS OBSERVACION, " _
            + " M.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " _
            + " (V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) AS IMPORTE, " _
            + " ((V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) * V.COTIZACION1) AS IMPORTEINFORME, " _
            + " '' AS NUMTARJETA, '' AS TARJETA, " _
            + " RTRIM(TU.NUMTURNO) AS NUMTURNO, RTRIM(TU.DESTURNO) AS DESTURNO, TU.CODTURNO AS CODTURNO " _
            + "FROM VENTAS V INNER JOIN COBRADOR CB ON V.CODUSUARIO = CB.USUARIO " _
            + " INNER JOIN CAJA C ON C.CODCOBRADOR = CB.CODCOBRADOR " _
            + " INNER JOIN CAJACIERRE CC ON CC.NUMCAJA = C.NUMCAJA " _
            + " AND CC.CODCOBRADOR = CB.CODCOBRADOR " _
            + " /*AND V.FECHAVENTA BETWEEN CC.FECAPERTURA AND CC.FECCIERRE */" _
            + " INNER JOIN TURNO TU ON TU.CODTURNO = CC.CODTURNO " _
            + " INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA " _
            + " INNER JOIN CLIENTES CL ON V.CODCLIENTE = CL.CODCLIENTE " _
            + " INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE " _
            + " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA= V.NUMAPERTURA " _
            + " WHERE V.CODEMPRESA = " & empCodigo _
            & " " & condiciones & CONDICIONESVENTA & CONDICIONESAPERTURA _
            & " AND V.ESTADO = 1 " _
            + " UNION ALL " _
            + " SELECT CC.NUMCIERRE AS NUMCIERRE, " _
            + " CONVERT(VARCHAR(10), CC.FECAPERTURA, 103) AS FECHAAPERTURA, " _
            + " CONVERT(VARCHAR(10), CC.FECCIERRE, 103) AS FECHACIERRE, " _
            + " CAST(CC.FECAPERTURA AS DATETIME) AS FECHAORDEN, " _
            + " C.NUMCAJA AS NUMCAJA, (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " _
            + " CAST(CI.FECINGRESO AS DATETIME) AS FECHAORDEN, " _
            + " 4 AS ORDEN, 'INGRESOS VARIOS' AS TITULO, " _
            + " RTRIM(TE.NUMTIPOEGRESO) AS NUMFORCOBRO, RTRIM(TE.DESTIPOEGRESO) AS CONCEPTO, " _
            + " '' AS OBSERVACION, " _
            + " CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " _
            + " CI.IMPORTE AS IMPORTE, " _
            + " (CI.IMPORTE * CI.COTIZACION1) AS IMPORTEINFORME, " _
            + " '' AS NUMTARJETA, '' AS TARJETA, " _
            + " RTRIM(TU.NUMTURNO) AS NUMTURNO, RTRIM(TU.DESTURNO) AS DESTURNO, TU.CODTURNO AS CODTURNO " _
            + "FROM CAJAINGRESOS CI INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " _
            + " INNER JOIN TIPOEGRESO TE ON CI.CODTIPOEGRESO = TE.CODTIPOEGRESO " _
            + " INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA " _
            + " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " _
            + " INNER JOIN TURNO TU ON CI.CODTURNO = TU.CODTURNO " _
            + " INNER JOIN CAJACIERRE CC ON CC.NUMCIERRE = CI.NUMCIERRE " _
            + " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA= CI.NUMAPERTURA " _
            + " WHERE CI.CODEMPRESA = " & empCodigo _
            & " " & condiciones & CONDICIONESAPERTURA _
            & " AND CI.TIPOINGRESO = 1 " _
            + " UNION ALL " _
            + " SELECT CC.NUMCIERRE AS NUMCIERRE, " _
            + " CONVERT(VARCHAR(10), CC.FECAPERTURA, 103) AS FECHAAPERTURA, " _
            + " CONVERT(VARCHAR(10), CC.FECCIERRE, 103) AS FECHACIERRE, " _
            + " CAST(CC.FECAPERTURA AS DATETIME) AS FECHAORDEN, " _
            + " C.NUMCAJA AS NUMCAJA, (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " _
            + " CE.FECHAMOVIMIENTO AS FECHAORDEN, " _
            + " 5 AS ORDEN, 'EGRESOS VARIOS' AS TITULO, " _
            + " RTRIM(TE.NUMTIPOEGRESO) AS NUMFORCOBRO, RTRIM(TE.DESTIPOEGRESO) AS CONCEPTO, " _
            + " RTRIM(CE.OBSERVACION), " _
            + " CE.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " _
            + " CE.IMPORTE AS IMPORTE, " _
            + " (CE.IMPORTE * CE.COTIZACION1) AS IMPORTEINFORME, " _
            + " '' AS NUMTARJETA, '' AS TARJETA, " _
            + " RTRIM(TU.NUMTURNO) AS NUMTURNO, RTRIM(TU.DESTURNO) AS DESTURNO, TU.CODTURNO AS CODTURNO " _
            + "FROM CAJAEGRESOS CE INNER JOIN CAJA C ON CE.NUMCAJA = C.NUMCAJA " _
            + " INNER JOIN TIPOEGRESO TE ON CE.CODTIPOEGRESO = TE.CODTIPOEGRESO " _
            + " INNER JOIN MONEDA M ON CE.CODMONEDA = M.CODMONEDA " _
            + " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " _
            + " INNER JOIN TURNO TU ON CE.CODTURNO = TU.CODTURNO " _
            + " INNER JOIN CAJACIERRE CC ON CC.NUMCIERRE = CE.NUMCIERRE " _
            + " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA= CE.NUMAPERTURA " _
            + " WHERE CE.CODEMPRESA = " & empCodigo _
            & " " & condiciones & CONDICIONESAPERTURA _
            & " ORDER BY NUMCAJA, NUMTURNO, NUMCIERRE, ORDEN, CONCEPTO, NUMMONEDA, TARJETA "

        Try
            ' This must create the Detalle and Cabecera tables used below.
            Me.ds.ReadXml(Me.direccion)
            ser.Abrir(Me.sqlc)
            Me.cmd.Connection = Me.sqlc
            Me.cmd.CommandText = Me.sql
            Me.dr = Me.cmd.ExecuteReader

            While Me.dr.Read
                Me.row = Me.ds.Tables("Detalle").NewRow
                Me.row("Campo1") = CStr(Me.dr("NUMCIERRE"))
                Me.row("Campo2") = Me.dr("CAJA")
                Me.row("Campo3") = Me.dr("NUMFORCOBRO")
                Me.row("Campo4") = Me.dr("CONCEPTO")
                Me.row("Campo8") = Me.dr("NUMTURNO")
                Me.row("Campo9") = Me.dr("DESTURNO")
                ' TARJETA is '' on every non-card row: the first branch uses ISNULL and the others
                ' use a literal. Card rows show the card code and name with Campo7 set to "TAR";
                ' other rows show the currency and leave Campo7 empty.
                If Me.dr("TARJETA") = "" Then
                    Me.row("Campo5") = Me.dr("NUMMONEDA")
                    Me.row("Campo6") = Me.dr("DESMONEDA")
                    Me.row("Campo7") = ""
                Else
                    Me.row("Campo5") = Me.dr("NUMTARJETA")
                    Me.row("Campo6") = Me.dr("TARJETA")
                    Me.row("Campo7") = "TAR"
                End If
                ' Numero1 always keeps the amount in its own currency, with the sign from the
                ' query, so change rows stay negative.
                Me.row("Numero1") = Me.dr("IMPORTE")
                If codMoneda = Me.dr("CODMONEDA") Then
                    Me.row("Numero2") = Me.dr("IMPORTE")
                Else
                    ' For example, a change row with IMPORTEINFORME -140000 and cotizacion "7000"
                    ' at 0 decimals gives -20.
                    Me.row("Numero2") = Round(Me.dr("IMPORTEINFORME") / cotizacion, canDecimales)
                End If
                ' Only credit and voided rows build NUMFORCOBRO from the comprobante code, so they
                ' are the rows that can start with "NC". A value shorter than two characters, or a
                ' NULL, makes Substring or CStr throw. The inner Catch turns that case into an
                ' empty flag.
                Try
                    If CStr(Me.dr("NUMFORCOBRO")).Substring(0, 2) = "NC" Then
                        Me.row("Campo10") = "NC"
                    Else
                        Me.row("Campo10") = ""
                    End If
                Catch ex As Exception
                    Me.row("Campo10") = ""
                End Try
                ' ORDEN and TITULO let the report group rows into sections in query order.
                Me.row("Campo11") = Me.dr("ORDEN")
                Me.row("Campo12") = Me.dr("TITULO")
                Me.row("Campo13") = Me.dr("OBSERVACION")
                Me.ds.Tables("Detalle").Rows.Add(Me.row)
            End While

            ' Only the first selected date (Fecha) goes into the header.
            Me.row = Me.ds.Tables("Cabecera").NewRow
            Me.row("Campo1") = empDescripcion
            Me.row("Campo2") = Fecha
            Me.row("Campo4") = Caja
            Me.row("Campo6") = moneda
            Me.row("Campo7") = desturno1
            Me.row("Campo8") = desturno2
            Me.row("Numero2") = cotizacion
            Me.row("Campo9") = numapertura
            Me.ds.Tables("Cabecera").Rows.Add(Me.row)

        Catch ex As Exception
            ' The exception is only shown to the user, and ds is returned with whatever rows were
            ' added before it.
            MsgBox(ex.ToString)
        Finally
            ' The reader is closed before the connection, on every path.
            If Not dr Is Nothing Then
                dr.Close()
            End If
            ser.Cerrar(Me.sqlc)
        End Try

        ' The caller receives the shared ds field itself, so the next report call clears these
        ' rows.
        Return Me.ds

    End Function

#End Region

#End Region

End Class
