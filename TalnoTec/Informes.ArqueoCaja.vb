Imports BD.Datos
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports TicketCS.TicketWriter
Imports TicketCS.TicketWriter.BarcodeType
Imports TicketCS.TicketWriter.CutType
Imports TicketCS.TicketWriter.Font
Imports System.Text.RegularExpressions


Partial Public Class Informes

    Inherits BD.Conexion

    ''' <summary>
    ''' Builds the cash count of one box for the day in desdeFecha and returns the DataSet ds. The
    ''' sections below run one after another on cmd1 over sqlc1: each builds a query, reads it with
    ''' dr1 and appends rows to the Detalle table, tagging most of them in Campo3 ("0" meters, "1"
    ''' returns, "2" stock products, "3" deposits, "4" or "8" other families, "5" expenses, "6"
    ''' cheques, "7" closing balances). The condiciones* strings are pasted into the SQL as raw text
    ''' after existing conditions, so each must be empty or start with AND. Running totals end in
    ''' one Cabecera row.
    ''' </summary>
    Function infArqueoCaja(ByVal desdeCaja As String _
                           , ByVal hastaCaja As String _
                           , ByVal desdeFecha As String _
                           , ByVal hastaFecha As String _
                           , ByVal codMoneda As Long _
                           , ByVal moneda As String _
                           , ByVal cotizacion As String _
                           , ByVal canDecimales As Integer _
                           , ByVal tipo As Integer _
                           , ByVal condicionesIngreso As String _
                           , ByVal condicionesEgreso As String _
                           , ByVal condicionesIngresoFacturas As String _
                           , ByVal condicionesCheques As String _
                           , ByVal condicionesDepositos As String _
                           , ByVal condicionesEstado As String _
                           , ByVal condicionesEstadoFechaTipo As String _
                           , ByVal condicionesVenta As String _
                           , ByVal condicionesExpedicion As String _
                           , ByVal EmiteResumen As String _
                           , ByVal condicionesCierre As String _
                           , ByVal condicionesDevolucion As String _
                           , ByVal PicosActivos As String _
                           , ByVal condicionesCierreActual As String _
                           , ByVal condicionesTransferencia As String _
                           , ByVal condicionesCompras As String _
                           , ByVal numapertura As String _
                           , ByVal condicionesInventarioInicial As String _
                           , ByVal condicionesInventarioFinal As String _
                           , ByVal condicionesSaldoInicial As String _
                           , ByVal desdeTurno As String _
                           , ByVal hastaTurno As String) As DataSet

        ' codCaja is text pasted into the SQL as NUMCAJA = codCaja, so it must hold a plain
        ' number; an empty value leaves the comparison without a right side, the batch fails to
        ' parse and control lands in the Catch.
        Dim codCaja As String
        Dim codProducto As Long
        ' cajaanterior, marca, sucursal, fechaInforme and cotizOriginal are set inside the meter
        ' loop and then written unchanged into Campo2 and Campo4 to Campo7 by several later
        ' sections, so when the meter query gives no usable rows those sections get cajaanterior
        ' as "" and the others as never assigned.
        Dim cajaanterior, obs, numMoneda, concepto, marca, sucursal, fechaInforme, cotizOriginal As String
        Dim codigoBarra As String
        Dim coeficiente, precioVenta, total As Decimal
        ' cantidadG sums, for the product being read, the quantity dispensed by each of its
        ' meters; cantidadNeto1 holds the credit, card, credit expedition and returned quantity of
        ' the last meter row read. Their difference, priced at precioVentaGasoleoDet, is the
        ' per-product amount added into totImporteDifgasoleo, which becomes the Cabecera Numero5.
        Dim cantidadG, cantidadNeto1, CantidadDiferencias, totalImporteDiferencias, totImporteDifgasoleo As Decimal
        ' TotalImporteDif is one meter's dispensed quantity; precioVentaGasoleoDet is the last
        ' non-zero price found and is carried into any later row whose own prices are both 0.
        Dim importeF, saldoInicialF, cantPurgaTot, TotalImporteDif, precioVentaGasoleoDet As Decimal
        Dim cantGasoleo, total_gasoleo, totalImporteGasoleo As Decimal
        Dim cantidadCreditoVenta As Double
        Dim importeCantidadCreditoVenta As Double
        Dim codProductoVenta As Integer

        ' ds is not local to this method, so clearing it also empties a DataSet returned by an
        ' earlier call, since the same instance is refilled and returned.
        ds.Clear()

        Dim condicionesPico As String
        Dim condicionesfam1 As String

        If CType(PicosActivos, Boolean) = True Then
            condicionesPico = " AND ME.ACTIVO = 1 "
            condicionesfam1 = " AND XME.ACTIVO = 1 "
        Else
            condicionesPico = " AND (ME.ACTIVO = 0 OR ME.ACTIVO IS NULL) "
            condicionesfam1 = " AND (XME.ACTIVO = 0 OR XME.ACTIVO IS NULL) "
        End If

        ' One Try covers every section through the header row, so an error in any query or
        ' conversion skips all later sections and the Cabecera row, while the Finally still clears
        ' the parameters and closes the connections. The PicosActivos conversion above runs before
        ' the Try, so text that cannot become a Boolean throws straight to the caller.
        Try

            ' ReadXml loads the report layout, and any rows the file holds, from direccion; every
            ' section below indexes ds.Tables("Detalle") and ds.Tables("Cabecera") with CampoN and
            ' NumeroN columns, so the file must define them or the first NewRow throws into the
            ' Catch.
            ds.ReadXml(direccion)
            cajaanterior = ""
            Dim inicio As Boolean = False
            inicio = True

            ' The same Validar_Tabla call with the same arguments is repeated before several later
            ' sections; only the meter query and the closing balance query paste codCaja into
            ' their text.
            codCaja = funcion.Validar_Tabla("NUMCAJA", "CAJA", "NUMEROCAJA", desdeCaja, empCodigo)

            ' The six parameters are added once and stay on cmd1 for every later query of this
            ' method, used or not, until the Finally clears them. They are VarChar, so dates
            ' travel as text and each CAST(@desdeFecha AS DATETIME) reads them in the server
            ' session's date format; an unambiguous form such as yyyymmdd reads the same
            ' everywhere. A Nothing argument becomes "", which CAST turns into the datetime base
            ' date (day 0).
            cmd1.Parameters.Clear()
            cmd1.Parameters.Add("@desdeFecha", SqlDbType.VarChar).Value = If(desdeFecha, String.Empty)
            cmd1.Parameters.Add("@hastaFecha", SqlDbType.VarChar).Value = If(hastaFecha, String.Empty)
            ' Turn bounds are compared with DESTURNO as text, not as numbers: with turns named '9'
            ' and '10', the range '1' to '9' takes both, because '10' sorts between '1' and '9'.
            cmd1.Parameters.Add("@desdeTurno", SqlDbType.VarChar).Value = If(desdeTurno, String.Empty)
            cmd1.Parameters.Add("@hastaTurno", SqlDbType.VarChar).Value = If(hastaTurno, String.Empty)
            ' @desdeCaja and @numapertura are read only by the stock section's opening variables,
            ' @hastaFecha by the meter detail filter and the stock function, and the turn bounds
            ' only by the meter query. The condiciones* strings may also name any of them, since
            ' they run on the same command.
            cmd1.Parameters.Add("@desdeCaja", SqlDbType.VarChar).Value = If(desdeCaja, String.Empty)
            cmd1.Parameters.Add("@numapertura", SqlDbType.VarChar).Value = If(numapertura, String.Empty)

            ' The batch first fixes @UltimaFechaAnterior, the latest close of this box before
            ' @desdeFecha, and @UltimoIndice, the highest turn INDICE closed that day.
            ' SALDOINICIAL, a meter's starting reading, is the closing reading of the highest
            ' NUMCIERRE among the same day's turns with a lower INDICE; failing that, the close of
            ' turn @UltimoIndice on @UltimaFechaAnterior; failing both, 0. Example: with turns of
            ' INDICE 1, 2 and 3, turn 2 starts from turn 1's reading, and turn 1 from the last
            ' turn of the previous closing day.
            sql = ""

            ' Both IF branches return the same columns and differ only in where meters come from.
            ' When @desdeFecha is today, compared as dd/mm/yyyy text (style 103) so the time is
            ' ignored, MEDIDORES is joined directly; otherwise each meter's MEDIDORESDETALLE rows
            ' whose FECHADESDE to FECHAHASTA span (an open end counts as now) covers the whole
            ' range are used, or all its rows when none covers it. Only closes dated @desdeFecha
            ' are read. ORDER BY MED.CODPRODUCTO keeps a product's meters together, which the
            ' reading loop depends on.
            sql = "DECLARE @FECHA DATETIME" & vbCrLf &
                  "DECLARE @UltimaFechaAnterior AS DATETIME" & vbCrLf &
                  "DECLARE @UltimoIndice AS NUMERIC" & vbCrLf &
                  "SET @FECHA = @desdeFecha" & vbCrLf &
                  "SET @UltimaFechaAnterior = (SELECT MAX(FECCIERRE) FROM CAJACIERREMEDIDOR " & vbCrLf &
                  "							WHERE NUMCAJA = " & codCaja &
                  " AND FECCIERRE < CAST(@FECHA AS DATETIME))" & vbCrLf &
                  "SET @UltimoIndice = (SELECT MAX(INDICE) FROM CAJACIERREMEDIDOR CCM " & vbCrLf &
                  "					INNER JOIN TURNO T ON T.CODTURNO = CCM.CODTURNO " & vbCrLf &
                  "					WHERE NUMCAJA = " & codCaja &
                  " AND FECCIERRE = @UltimaFechaAnterior)" & vbCrLf &
                  "IF CONVERT(VARCHAR,@FECHA,103) = CONVERT(VARCHAR,GETDATE(),103) " & vbCrLf &
                  "BEGIN " & vbCrLf &
                  "SELECT CSM.SALDOCIERRE AS IMPORTE, CSM.SALDOCIERRE AS IMPORTEINFORME," & vbCrLf &
                  "ISNULL(CANTIDADPURGA,0) AS CANTIDADPURGA, MED.CODPRODUCTO AS CODPRODUCTO, RTRIM(DESMONEDA) AS DESMONEDA," & vbCrLf &
                  "RTRIM(NUMMEDIDOR) AS NUMMEDIDOR, RTRIM(DESMEDIDOR) AS DESMEDIDOR," & vbCrLf &
                  "ISNULL((SELECT SALDOCIERRE FROM CAJASALDOMEDIDOR CSM2" & vbCrLf &
                  "		INNER JOIN CAJACIERREMEDIDOR CCM2 ON CCM2.NUMCIERRE = CSM2.NUMCIERRE" & vbCrLf &
                  "		WHERE CSM2.CODMEDIDOR = CSM.CODMEDIDOR AND CSM2.CODMONEDA = CSM.CODMONEDA" & vbCrLf &
                  "		AND CCM2.NUMCAJA = CCM.NUMCAJA" & vbCrLf &
                  "		AND CCM2.NUMCIERRE =ISNULL((SELECT MAX(CCM3.NUMCIERRE) FROM CAJACIERREMEDIDOR CCM3" & vbCrLf &
                  "									INNER JOIN TURNO T2 ON T2.CODTURNO = CCM3.CODTURNO" & vbCrLf &
                  "									INNER JOIN CAJASALDOMEDIDOR CSM3 ON CSM3.NUMCIERRE = CCM3.NUMCIERRE" & vbCrLf &
                  "									WHERE CODMONEDA = CSM.CODMONEDA" & vbCrLf &
                  "									AND CCM3.NUMCAJA = CCM.NUMCAJA AND CCM3.FECCIERRE = CCM.FECCIERRE " & vbCrLf &
                  "									AND T2.INDICE < T.INDICE)" & vbCrLf &
                  "									,ISNULL((SELECT MAX(CCM3.NUMCIERRE) FROM CAJACIERREMEDIDOR CCM3" & vbCrLf &
                  "											INNER JOIN TURNO T2 ON T2.CODTURNO = CCM3.CODTURNO" & vbCrLf &
                  "											INNER JOIN CAJASALDOMEDIDOR CSM3 ON CSM3.NUMCIERRE = CCM3.NUMCIERRE" & vbCrLf &
                  "											WHERE CODMONEDA = CSM.CODMONEDA" & vbCrLf &
                  "											AND CCM3.NUMCAJA = CCM.NUMCAJA AND FECCIERRE = @UltimaFechaAnterior " & vbCrLf &
                  "											AND T2.INDICE = @UltimoIndice),0)))" & vbCrLf &
                  ",0) AS SALDOINICIAL," & vbCrLf &
                  "ISNULL((SELECT MAX(VD.PRECIOVENTALISTA) FROM VENTAS V" & vbCrLf &
                  "		INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA" & vbCrLf &
                  "		WHERE VD.CODPRODUCTO = MED.CODPRODUCTO AND V.NUMCAJA = CCM.NUMCAJA" & vbCrLf &
                  "		AND V.FECHAVENTA = CCM.FECCIERRE AND V.CODTURNO = CCM.CODTURNO" & vbCrLf &
                  "		AND V.NUMAPERTURA = CC.NUMAPERTURA)" & vbCrLf &
                  "		,ISNULL((SELECT MAX(VD.PRECIOVENTALISTA) FROM VENTAS V" & vbCrLf &
                  "				INNER JOIN VENTASDETALLE VD ON V.CODVENTA = VD.CODVENTA" & vbCrLf &
                  "				WHERE MED.CODPRODUCTO = VD.CODPRODUCTO AND V.NUMCAJA = CCM.NUMCAJA" & vbCrLf &
                  "				AND V.CODTURNO = CCM.CODTURNO AND V.NUMAPERTURA = CC.NUMAPERTURA " & vbCrLf &
                  "				AND V.ESTADO = 0 AND V.FECHAVENTA = (SELECT MAX(V1.FECHAVENTA) FROM VENTAS V1" & vbCrLf &
                  "													INNER JOIN VENTASDETALLE VD1 ON V1.CODVENTA = VD1.CODVENTA" & vbCrLf &
                  "													WHERE VD.CODPRODUCTO = MED.CODPRODUCTO AND V.NUMCAJA = CCM.NUMCAJA" & vbCrLf &
                  "													AND V1.FECHAVENTA < CCM.FECCIERRE))" & vbCrLf &
                  "				,ISNULL((SELECT PC.PRECIOVENTA FROM PRECIO PC" & vbCrLf &
                  "						INNER JOIN CAJA CA ON CA.CODSUCURSAL = PC.CODSUCURSAL" & vbCrLf &
                  "						AND CA.NUMCAJA = CCM.NUMCAJA" & vbCrLf &
                  "						WHERE PC.CODPRODUCTO = MED.CODPRODUCTO)" & vbCrLf &
                  "						,0))) AS PRECIOVENTA," & vbCrLf &
                  "ISNULL((SELECT PRECIOVENTALISTA FROM EXPEDICION EX" & vbCrLf &
                  "		INNER JOIN EXPEDICIONDETALLE EXD ON EX.CODEXPEDICION = EXD.CODEXPEDICION" & vbCrLf &
                  "		WHERE EXD.CODPRODUCTO = MED.CODPRODUCTO AND EX.NUMCAJA =CCM.NUMCAJA" & vbCrLf &
                  "		AND EX.CODTURNO = CCM.CODTURNO AND EX.NUMAPERTURA = CC.NUMAPERTURA" & vbCrLf &
                  "		AND EX.FECHAEXPEDICION = CCM.FECCIERRE)" & vbCrLf &
                  "		,0) AS PRECIOVENTAEXP," & vbCrLf &
                  "ISNULL((SELECT SUM(CANTIDADVENTA) FROM VENTAS V" & vbCrLf &
                  "		INNER JOIN VENTASDETALLE VD ON V.CODVENTA = VD.CODVENTA" & vbCrLf &
                  "		WHERE VD.CODPRODUCTO = MED.CODPRODUCTO AND V.NUMCAJA = CCM.NUMCAJA" & vbCrLf &
                  "		AND V.CODTURNO = CCM.CODTURNO AND V.NUMAPERTURA = CC.NUMAPERTURA" & vbCrLf &
                  "		AND V.ESTADO = 0 AND V.MODALIDADPAGO =1 AND V.FECHAVENTA = CCM.FECCIERRE)" & vbCrLf &
                  "		,0) AS CANTIDADCREDITOVENTA," & vbCrLf &
                  "ISNULL((SELECT SUM(CANTIDADVENTA) FROM VENTAS V" & vbCrLf &
                  "		INNER JOIN VENTASDETALLE VD ON V.CODVENTA = VD.CODVENTA" & vbCrLf &
                  "		WHERE VD.CODPRODUCTO = MED.CODPRODUCTO AND V.NUMCAJA = CCM.NUMCAJA" & vbCrLf &
                  "		AND V.CODTURNO = CCM.CODTURNO AND V.NUMAPERTURA = CC.NUMAPERTURA" & vbCrLf &
                  "		AND V.ESTADO = 0 AND V.MODALIDADPAGO =0 AND V.FECHAVENTA = CCM.FECCIERRE)" & vbCrLf &
                  "		,0) AS CANTIDADCONTADOVENTA," & vbCrLf &
                  "ISNULL((SELECT SUM(DVD.CANTIDADDEVUELTA) FROM DEVOLUCION DV" & vbCrLf &
                  "		INNER JOIN DEVOLUCIONDETALLE DVD ON DV.CODDEVOLUCION = DVD.CODDEVOLUCION" & vbCrLf &
                  "		WHERE DVD.CODPRODUCTO = MED.CODPRODUCTO AND DV.NUMCAJA = CCM.NUMCAJA" & vbCrLf &
                  "		AND DV.CODTURNO = CCM.CODTURNO AND DV.NUMAPERTURA = CC.NUMAPERTURA" & vbCrLf &
                  "		AND FECHADEVOLUCION = CCM.FECCIERRE)" & vbCrLf &
                  "		,0) AS CANTIDADDEVUELTA," & vbCrLf &
                  "ISNULL((SELECT SUM(VD.CANTIDADVENTA) FROM VENTAS V" & vbCrLf &
                  "		INNER JOIN VENTASDETALLE VD ON V.CODVENTA = VD.CODVENTA " & vbCrLf &
                  "		INNER JOIN CAJAFACTURASCOBRADAS CFC ON CFC.CODVENTA = V.CODVENTA" & vbCrLf &
                  "		INNER JOIN CAJAFORMACOBRO CFORC ON CFORC.CODINGRESO = CFC.CODINGRESO" & vbCrLf &
                  "		INNER JOIN TIPOFORMACOBRO TFC ON TFC.CODFORCOBRO = CFORC.CODFORCOBRO" & vbCrLf &
                  "		WHERE VD.CODPRODUCTO = MED.CODPRODUCTO AND V.NUMCAJA = CCM.NUMCAJA " & vbCrLf &
                  "		AND V.CODTURNO = CCM.CODTURNO AND TFC.NUMFORCOBRO = 'TAR' " & vbCrLf &
                  "		AND V.NUMAPERTURA = CC.NUMAPERTURA AND V.FECHAVENTA = CCM.FECCIERRE)" & vbCrLf &
                  "		,0) AS CANTIDADVENTATARJETA," & vbCrLf &
                  "ISNULL((SELECT SUM(EXD.CANTIDAD) FROM EXPEDICION EX" & vbCrLf &
                  "		INNER JOIN EXPEDICIONDETALLE EXD ON EX.CODEXPEDICION = EXD.CODEXPEDICION" & vbCrLf &
                  "		WHERE EXD.CODPRODUCTO = MED.CODPRODUCTO AND EX.NUMCAJA =CCM.NUMCAJA" & vbCrLf &
                  "		AND EX.CODTURNO = CCM.CODTURNO AND EX.NUMAPERTURA = CC.NUMAPERTURA" & vbCrLf &
                  "		AND EX.FECHAEXPEDICION = CCM.FECCIERRE AND MODALIDADPAGO = 1)" & vbCrLf &
                  "		,0) AS CANTIDADCREDITOEXPEDICION" & vbCrLf &
                  "FROM CAJASALDOMEDIDOR CSM" & vbCrLf &
                  "INNER JOIN MEDIDORES MED ON MED.CODMEDIDOR = CSM.CODMEDIDOR" & vbCrLf &
                  "INNER JOIN MONEDA M ON M.CODMONEDA = CSM.CODMONEDA" & vbCrLf &
                  "INNER JOIN CAJACIERREMEDIDOR CCM ON CCM.NUMCIERRE = CSM.NUMCIERRE" & vbCrLf &
                  "INNER JOIN CAJACIERRE CC ON CC.FECCIERRE = CCM.FECCIERRE AND CC.NUMCAJA = CCM.NUMCAJA AND CC.CODTURNO = CCM.CODTURNO" & vbCrLf &
                  "INNER JOIN TURNO T ON T.CODTURNO = CCM.CODTURNO " & vbCrLf &
                  "WHERE CCM.NUMCAJA = " & codCaja &
                  "  AND DESTURNO >= @desdeTurno AND DESTURNO <= @hastaTurno" &
                  "  AND CCM.FECCIERRE = CAST(@desdeFecha AS DATETIME) " & vbCrLf &
                  "ORDER BY MED.CODPRODUCTO " & vbCrLf &
                  "END" & vbCrLf &
                  "ELSE" & vbCrLf &
                  "BEGIN " & vbCrLf &
                  "SELECT CSM.SALDOCIERRE AS IMPORTE, CSM.SALDOCIERRE AS IMPORTEINFORME," & vbCrLf &
                  "ISNULL(CANTIDADPURGA,0) AS CANTIDADPURGA, MED.CODPRODUCTO AS CODPRODUCTO, RTRIM(DESMONEDA) AS DESMONEDA," & vbCrLf &
                  "RTRIM(NUMMEDIDOR) AS NUMMEDIDOR, RTRIM(DESMEDIDOR) AS DESMEDIDOR," & vbCrLf &
                  "ISNULL((SELECT SALDOCIERRE FROM CAJASALDOMEDIDOR CSM2" & vbCrLf &
                  "		INNER JOIN CAJACIERREMEDIDOR CCM2 ON CCM2.NUMCIERRE = CSM2.NUMCIERRE" & vbCrLf &
                  "		WHERE CSM2.CODMEDIDOR = CSM.CODMEDIDOR AND CSM2.CODMONEDA = CSM.CODMONEDA" & vbCrLf &
                  "		AND CCM2.NUMCAJA = CCM.NUMCAJA" & vbCrLf &
                  "		AND CCM2.NUMCIERRE =ISNULL((SELECT MAX(CCM3.NUMCIERRE) FROM CAJACIERREMEDIDOR CCM3" & vbCrLf &
                  "									INNER JOIN TURNO T2 ON T2.CODTURNO = CCM3.CODTURNO" & vbCrLf &
                  "									INNER JOIN CAJASALDOMEDIDOR CSM3 ON CSM3.NUMCIERRE = CCM3.NUMCIERRE" & vbCrLf &
                  "									WHERE CODMONEDA = CSM.CODMONEDA" & vbCrLf &
                  "									AND CCM3.NUMCAJA = CCM.NUMCAJA AND CCM3.FECCIERRE = CCM.FECCIERRE " & vbCrLf &
                  "									AND T2.INDICE < T.INDICE)" & vbCrLf &
                  "									,ISNULL((SELECT MAX(CCM3.NUMCIERRE) FROM CAJACIERREMEDIDOR CCM3" & vbCrLf &
                  "											INNER JOIN TURNO T2 ON T2.CODTURNO = CCM3.CODTURNO" & vbCrLf &
                  "											INNER JOIN CAJASALDOMEDIDOR CSM3 ON CSM3.NUMCIERRE = CCM3.NUMCIERRE" & vbCrLf &
                  "											WHERE CODMONEDA = CSM.CODMONEDA" & vbCrLf &
                  "											AND CCM3.NUMCAJA = CCM.NUMCAJA AND FECCIERRE = @UltimaFechaAnterior " & vbCrLf &
                  "											AND T2.INDICE = @UltimoIndice),0)))" & vbCrLf &
                  ",0) AS SALDOINICIAL," & vbCrLf &
                  "ISNULL((SELECT MAX(VD.PRECIOVENTALISTA) FROM VENTAS V" & vbCrLf &
                  "		INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA" & vbCrLf &
                  "		WHERE VD.CODPRODUCTO = MED.CODPRODUCTO AND V.NUMCAJA = CCM.NUMCAJA" & vbCrLf &
                  "		AND V.FECHAVENTA = CCM.FECCIERRE AND V.CODTURNO = CCM.CODTURNO" & vbCrLf &
                  "		AND V.NUMAPERTURA = CC.NUMAPERTURA)" & vbCrLf &
                  "		,ISNULL((SELECT MAX(VD.PRECIOVENTALISTA) FROM VENTAS V" & vbCrLf &
                  "				INNER JOIN VENTASDETALLE VD ON V.CODVENTA = VD.CODVENTA" & vbCrLf &
                  "				WHERE MED.CODPRODUCTO = VD.CODPRODUCTO AND V.NUMCAJA = CCM.NUMCAJA" & vbCrLf &
                  "				AND V.CODTURNO = CCM.CODTURNO AND V.NUMAPERTURA = CC.NUMAPERTURA " & vbCrLf &
                  "				AND V.ESTADO = 0 AND V.FECHAVENTA = (SELECT MAX(V1.FECHAVENTA) FROM VENTAS V1" & vbCrLf &
                  "													INNER JOIN VENTASDETALLE VD1 ON V1.CODVENTA = VD1.CODVENTA" & vbCrLf &
                  "													WHERE VD.CODPRODUCTO = MED.CODPRODUCTO AND V.NUMCAJA = CCM.NUMCAJA" & vbCrLf &
                  "													AND V1.FECHAVENTA < CCM.FECCIERRE))" & vbCrLf &
                  "				,ISNULL((SELECT PC.PRECIOVENTA FROM PRECIO PC" & vbCrLf &
                  "						INNER JOIN CAJA CA ON CA.CODSUCURSAL = PC.CODSUCURSAL" & vbCrLf &
                  "						AND CA.NUMCAJA = CCM.NUMCAJA" & vbCrLf &
                  "						WHERE PC.CODPRODUCTO = MED.CODPRODUCTO)" & vbCrLf &
                  "						,0))) AS PRECIOVENTA," & vbCrLf &
                  "ISNULL((SELECT PRECIOVENTALISTA FROM EXPEDICION EX" & vbCrLf &
                  "		INNER JOIN EXPEDICIONDETALLE EXD ON EX.CODEXPEDICION = EXD.CODEXPEDICION" & vbCrLf &
                  "		WHERE EXD.CODPRODUCTO = MED.CODPRODUCTO AND EX.NUMCAJA =CCM.NUMCAJA" & vbCrLf &
                  "		AND EX.CODTURNO = CCM.CODTURNO AND EX.NUMAPERTURA = CC.NUMAPERTURA" & vbCrLf &
                  "		AND EX.FECHAEXPEDICION = CCM.FECCIERRE)" & vbCrLf &
                  "		,0) AS PRECIOVENTAEXP," & vbCrLf &
                  "ISNULL((SELECT SUM(CANTIDADVENTA) FROM VENTAS V" & vbCrLf &
                  "		INNER JOIN VENTASDETALLE VD ON V.CODVENTA = VD.CODVENTA" & vbCrLf &
                  "		WHERE VD.CODPRODUCTO = MED.CODPRODUCTO AND V.NUMCAJA = CCM.NUMCAJA" & vbCrLf &
                  "		AND V.CODTURNO = CCM.CODTURNO AND V.NUMAPERTURA = CC.NUMAPERTURA" & vbCrLf &
                  "		AND V.ESTADO = 0 AND V.MODALIDADPAGO =1 AND V.FECHAVENTA = CCM.FECCIERRE)" & vbCrLf &
                  "		,0) AS CANTIDADCREDITOVENTA," & vbCrLf &
                  "ISNULL((SELECT SUM(CANTIDADVENTA) FROM VENTAS V" & vbCrLf &
                  "		INNER JOIN VENTASDETALLE VD ON V.CODVENTA = VD.CODVENTA" & vbCrLf &
                  "		WHERE VD.CODPRODUCTO = MED.CODPRODUCTO AND V.NUMCAJA = CCM.NUMCAJA" & vbCrLf &
                  "		AND V.CODTURNO = CCM.CODTURNO AND V.NUMAPERTURA = CC.NUMAPERTURA" & vbCrLf &
                  "		AND V.ESTADO = 0 AND V.MODALIDADPAGO =0 AND V.FECHAVENTA = CCM.FECCIERRE)" & vbCrLf &
                  "		,0) AS CANTIDADCONTADOVENTA," & vbCrLf &
                  "ISNULL((SELECT SUM(DVD.CANTIDADDEVUELTA) FROM DEVOLUCION DV" & vbCrLf &
                  "		INNER JOIN DEVOLUCIONDETALLE DVD ON DV.CODDEVOLUCION = DVD.CODDEVOLUCION" & vbCrLf &
                  "		WHERE DVD.CODPRODUCTO = MED.CODPRODUCTO AND DV.NUMCAJA = CCM.NUMCAJA" & vbCrLf &
                  "		AND DV.CODTURNO = CCM.CODTURNO AND DV.NUMAPERTURA = CC.NUMAPERTURA" & vbCrLf &
                  "		AND FECHADEVOLUCION = CCM.FECCIERRE)" & vbCrLf &
                  "		,0) AS CANTIDADDEVUELTA," & vbCrLf &
                  "ISNULL((SELECT SUM(VD.CANTIDADVENTA) FROM VENTAS V" & vbCrLf &
                  "		INNER JOIN VENTASDETALLE VD ON V.CODVENTA = VD.CODVENTA " & vbCrLf &
                  "		INNER JOIN CAJAFACTURASCOBRADAS CFC ON CFC.CODVENTA = V.CODVENTA" & vbCrLf &
                  "		INNER JOIN CAJAFORMACOBRO CFORC ON CFORC.CODINGRESO = CFC.CODINGRESO" & vbCrLf &
                  "		INNER JOIN TIPOFORMACOBRO TFC ON TFC.CODFORCOBRO = CFORC.CODFORCOBRO" & vbCrLf &
                  "		WHERE VD.CODPRODUCTO = MED.CODPRODUCTO AND V.NUMCAJA = CCM.NUMCAJA " & vbCrLf &
                  "		AND V.CODTURNO = CCM.CODTURNO AND TFC.NUMFORCOBRO = 'TAR' " & vbCrLf &
                  "		AND V.NUMAPERTURA = CC.NUMAPERTURA AND V.FECHAVENTA = CCM.FECCIERRE)" & vbCrLf &
                  "		,0) AS CANTIDADVENTATARJETA," & vbCrLf &
                  "ISNULL((SELECT SUM(EXD.CANTIDAD) FROM EXPEDICION EX" & vbCrLf &
                  "		INNER JOIN EXPEDICIONDETALLE EXD ON EX.CODEXPEDICION = EXD.CODEXPEDICION" & vbCrLf &
                  "		WHERE EXD.CODPRODUCTO = MED.CODPRODUCTO AND EX.NUMCAJA =CCM.NUMCAJA" & vbCrLf &
                  "		AND EX.CODTURNO = CCM.CODTURNO AND EX.NUMAPERTURA = CC.NUMAPERTURA" & vbCrLf &
                  "		AND EX.FECHAEXPEDICION = CCM.FECCIERRE AND MODALIDADPAGO = 1)" & vbCrLf &
                  "		,0) AS CANTIDADCREDITOEXPEDICION" & vbCrLf &
                  "FROM CAJASALDOMEDIDOR CSM" & vbCrLf &
                  "INNER JOIN (SELECT * FROM MEDIDORESDETALLE " & vbCrLf &
                  "			WHERE CODMEDIDOR NOT IN (SELECT CODMEDIDOR " & vbCrLf &
                  "									FROM MEDIDORESDETALLE " & vbCrLf &
                  "									WHERE FECHADESDE <= CAST(@desdeFecha AS DATETIME) AND ISNULL(FECHAHASTA,GETDATE()) >= CAST(@hastaFecha AS DATETIME))" & vbCrLf &
                  "			UNION" & vbCrLf &
                  "			SELECT * FROM MEDIDORESDETALLE " & vbCrLf &
                  "			WHERE FECHADESDE<= CAST(@desdeFecha AS DATETIME) AND ISNULL(FECHAHASTA,GETDATE()) >=  CAST(@hastaFecha AS DATETIME)) MED ON MED.CODMEDIDOR = CSM.CODMEDIDOR" & vbCrLf &
                  "INNER JOIN MONEDA M ON M.CODMONEDA = CSM.CODMONEDA" & vbCrLf &
                  "INNER JOIN CAJACIERREMEDIDOR CCM ON CCM.NUMCIERRE = CSM.NUMCIERRE" & vbCrLf &
                  "INNER JOIN CAJACIERRE CC ON CC.FECCIERRE = CCM.FECCIERRE AND CC.NUMCAJA = CCM.NUMCAJA AND CC.CODTURNO = CCM.CODTURNO" & vbCrLf &
                  "INNER JOIN TURNO T ON T.CODTURNO = CCM.CODTURNO " & vbCrLf &
                  "WHERE CCM.NUMCAJA = " & codCaja & " AND DESTURNO >= @desdeTurno AND DESTURNO <= @hastaTurno AND CCM.FECCIERRE = CAST(@desdeFecha AS DATETIME) " & vbCrLf &
                  "ORDER BY MED.CODPRODUCTO " & vbCrLf &
                  "END"

            ' The quantity columns filter on the product and on the reading's close (box, turn,
            ' opening and close date), never on the meter. MODALIDADPAGO 1 counts as credit and 0
            ' as cash, as the aliases say; the credit and cash sale sums take only ESTADO 0 sales,
            ' and CANTIDADVENTATARJETA sums sales paid through a form whose NUMFORCOBRO is 'TAR'.
            ser.Abrir(sqlc1)
            cmd1.Connection = sqlc1
            ' PRECIOVENTA falls back in steps: the highest list price sold of the product in the
            ' same close, then one taken from sales on an earlier date, then the PRECIO price of
            ' the box's branch, then 0; PRECIOVENTAEXP is the expedition list price of the same
            ' close, or 0.
            cmd1.CommandText = sql
            ' 3,000,000 seconds is about 34.7 days, so queries here are in practice never cut off
            ' by time. The value stays on cmd1 and applies to every later query of this method,
            ' none of which sets its own.
            cmd1.CommandTimeout = 3000000
            ' The open reader keeps sqlc1 busy until dr1.Close, so each section closes its reader
            ' before the next ExecuteReader. ABD.Abrir returns at once when the connection is
            ' already open, so the later Abrir calls keep using this same connection rather than
            ' opening another.
            dr1 = cmd1.ExecuteReader()
            Dim numFila As Integer = 0

            Dim dtGasoil As New DataTable("detVentasCombustible")

            ' dtGasoil is a scratch table kept only for this call: one row per meter reading, with
            ' its product, dispensed quantity and priced amount, read back by the stock section to
            ' total each product. Cantidad and TotalImporte are String columns, so the Decimal
            ' values are stored as text and turned back into numbers by late binding when summed.
            dtGasoil = New DataTable("detVentasCombustible")
            Dim dc6 As DataColumn
            Dim dc7 As DataColumn
            Dim dc8 As DataColumn
            Dim dc9 As DataColumn
            dc6 = New DataColumn("Lin", GetType(Long))
            dc7 = New DataColumn("CodProducto", GetType(Long))
            dc8 = New DataColumn("Cantidad", GetType(String))
            dc9 = New DataColumn("TotalImporte", GetType(String))
            dtGasoil.Columns.Add(dc6)
            dtGasoil.Columns.Add(dc7)
            dtGasoil.Columns.Add(dc8)
            dtGasoil.Columns.Add(dc9)


            ' Rows with a NULL IMPORTEINFORME are skipped entirely, before any total changes.
            ' numFila only marks the first row, so codProducto starts as that row's product and no
            ' difference is computed before a product has been read.
            Do While dr1.Read()

                If Not IsDBNull(dr1("IMPORTEINFORME")) Then

                    ' NewRow only builds a detached row; it joins Detalle at Rows.Add, so a row
                    ' made for a negative reading is simply dropped.
                    row = ds.Tables("Detalle").NewRow()

                    If numFila = 0 Then
                        codProducto = dr1("CODPRODUCTO")
                        numFila = 1
                    End If

                    ' A new product code closes the previous product: its difference uses
                    ' cantidadG, cantidadNeto1 and precioVentaGasoleoDet while they still hold
                    ' that product's values, before this row overwrites them. Example: two meters
                    ' that dispensed 150 and 130 give cantidadG 280; with a last cantidadNeto1 of
                    ' 80 and a price of 7350 the difference is 200 and the amount Math.Round(200 *
                    ' 7350, 0) = 1,470,000.
                    If Not codProducto = dr1("CODPRODUCTO") Then
                        CantidadDiferencias = cantidadG - cantidadNeto1
                        totalImporteDiferencias = Math.Round(CantidadDiferencias * precioVentaGasoleoDet, 0)
                        totImporteDifgasoleo += totalImporteDiferencias
                        codProducto = dr1("CODPRODUCTO")
                        ' Only cantidadG is reset; cantidadNeto1 needs no reset because the next
                        ' non-negative reading overwrites it.
                        cantidadG = 0
                    End If

                    ' These are set again from the arguments on every reading row; the later
                    ' sections write them as they stand after this loop.
                    obs = ""
                    numMoneda = 0
                    cajaanterior = desdeCaja
                    concepto = ""
                    marca = ""
                    sucursal = ""
                    fechaInforme = desdeFecha
                    cotizOriginal = ""

                    ' A negative reading adds nothing: no Detalle row, no dtGasoil row and no
                    ' change to cantidadG or cantidadNeto1, although the product change check
                    ' above has already run for it.
                    If dr1("IMPORTEINFORME") >= 0 Then

                        ' Meter rows carry Campo3 "0", the box as typed in Campo2, the product
                        ' code in Campo10, the closing reading in Numero1, the starting reading in
                        ' Numero2 and the purge in Numero10.
                        row("Campo1") = dr1("NUMMEDIDOR") + "-" + dr1("DESMEDIDOR")
                        row("Campo2") = cajaanterior
                        row("Campo3") = "0"
                        row("Campo4") = marca
                        row("Campo5") = sucursal
                        row("Campo6") = fechaInforme
                        row("Campo7") = cotizOriginal
                        row("Campo10") = dr1("CODPRODUCTO")
                        row("Numero1") = dr1("IMPORTEINFORME")
                        row("Numero2") = dr1("SALDOINICIAL")
                        row("Numero10") = dr1("CANTIDADPURGA")

                        ' The sale price is preferred and the expedition price used only when the
                        ' sale price is 0; both are divided by cotizacion, a String that late
                        ' binding converts with the current culture, and rounded to canDecimales.
                        ' Example: 14700 with cotizacion "2" and 2 decimals gives 7350. When both
                        ' prices are 0, Numero3 stays unset and precioVentaGasoleoDet keeps the
                        ' previous row's price.
                        If dr1("PRECIOVENTA") > 0 Then

                            row("Numero3") = Math.Round(dr1("PRECIOVENTA") / cotizacion, canDecimales)
                            precioVentaGasoleoDet = Math.Round(dr1("PRECIOVENTA") / cotizacion, canDecimales)
                        Else
                            If dr1("PRECIOVENTAEXP") > 0 Then
                                row("Numero3") = Math.Round(dr1("PRECIOVENTAEXP") / cotizacion, canDecimales)
                                precioVentaGasoleoDet = Math.Round(dr1("PRECIOVENTAEXP") / cotizacion, canDecimales)
                            End If
                        End If
                        row("Numero4") = 0
                        row("Numero5") = 0
                        row("Numero6") = 0

                        ' Numero20 adds credit sales, credit expeditions and returns, and Numero21
                        ' is cash sales. Card sales stay out of Numero20 but are part of
                        ' cantidadNeto1 below.
                        row("Numero20") = dr1("CANTIDADCREDITOVENTA") + dr1("CANTIDADCREDITOEXPEDICION") + dr1("CANTIDADDEVUELTA")
                        Dim cantidadTic As String = dr1("CANTIDADCREDITOVENTA") + dr1("CANTIDADVENTATARJETA") + dr1("CANTIDADCREDITOEXPEDICION") + dr1("CANTIDADDEVUELTA")

                        row("Numero21") = dr1("CANTIDADCONTADOVENTA")

                        ' cantidadNeto1 is replaced on each row, not summed. Since every quantity
                        ' column filters on the product and the close but not the meter, all meter
                        ' rows of one product in the same close carry the same sums, and keeping
                        ' the last one counts them once; with several turns in range, only the
                        ' sums of the last row read for that product are used.
                        cantidadNeto1 = dr1("CANTIDADCREDITOVENTA") + dr1("CANTIDADVENTATARJETA") + dr1("CANTIDADCREDITOEXPEDICION") + dr1("CANTIDADDEVUELTA")
                        importeF = dr1("IMPORTEINFORME")
                        saldoInicialF = dr1("SALDOINICIAL")
                        cantPurgaTot = dr1("CANTIDADPURGA")
                        ' Quantity dispensed by this meter in the turn: closing reading minus
                        ' starting reading minus purge. Example: 10500 − 10200 − 20 = 280, added
                        ' into cantidadG for the product.
                        TotalImporteDif = importeF - saldoInicialF - cantPurgaTot
                        cantidadG = cantidadG + TotalImporteDif


                        ds.Tables("Detalle").Rows.Add(row)


                        ' Lin numbers the scratch rows from 1. The row is appended before its
                        ' cells are set, then reached by index n − 1, which is that same row
                        ' because dtGasoil is only ever appended to.
                        Dim n As Integer = dtGasoil.Rows.Count + 1
                        Dim nrf1 As DataRow
                        nrf1 = dtGasoil.NewRow
                        nrf1("Lin") = n

                        dtGasoil.Rows.Add(nrf1)
                        dtGasoil.Rows(n - 1)("Codproducto") = dr1("CODPRODUCTO")
                        dtGasoil.Rows(n - 1)("Cantidad") = TotalImporteDif
                        ' The amount is rounded to whole units using precioVentaGasoleoDet, which
                        ' may be a price carried over from an earlier row. Example: 280 * 7350 =
                        ' 2,058,000.
                        dtGasoil.Rows(n - 1)("TotalImporte") = Math.Round(TotalImporteDif * precioVentaGasoleoDet, 0)

                    End If
                End If

            Loop
            '============================gasoleo diferencias======================================
            CantidadDiferencias = cantidadG - cantidadNeto1
            ' The last product has no following product change, so its difference is added here
            ' after the loop; when no reading row was used, cantidadG and cantidadNeto1 are both 0
            ' and nothing is added.
            totalImporteDiferencias = Math.Round(CantidadDiferencias * precioVentaGasoleoDet, 0)
            totImporteDifgasoleo += totalImporteDiferencias

            ' The reader must be closed before the next ExecuteReader runs on the same open
            ' connection.
            dr1.Close()

            '============================devoluciones gasoleo======================================
            inicio = True
            codCaja = funcion.Validar_Tabla("NUMCAJA", "CAJA", "NUMEROCAJA", desdeCaja, empCodigo)
            ' Family '001' products of the company that appear in at least one return matching
            ' condicionesDevolucion, one row each, ordered by description. The box, turn and date
            ' limits come only from condicionesDevolucion, which lands in the three per-product
            ' subqueries and the product filter alike, so it may use only V, VD, C, TU and CA.
            ' CODIGOBARRAORDEN pads the trimmed barcode with zeros to 25 characters, '123'
            ' becoming 22 zeros and '123'; for a barcode longer than 25, REPLICATE gets a negative
            ' count and the column is NULL.
            sql = " SELECT REPLICATE('0',25-LEN(RTRIM(P.CODIGOBARRA)))+LTRIM(RTRIM(P.CODIGOBARRA)) AS CODIGOBARRAORDEN, " & vbCrLf &
                  " RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, RTRIM(P.DESPRODUCTO) AS DESCRIPCION, " & vbCrLf &
                  " ISNULL(P.ULTIMOCOSTO,0) AS ULTIMOCOSTO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION, " & vbCrLf &
                  " ISNULL((SELECT ISNULL((MAX(VD.PRECIOBRUTO)), 0) FROM DEVOLUCION V" & vbCrLf &
                  " INNER JOIN DEVOLUCIONDETALLE VD ON VD.CODDEVOLUCION = V.CODDEVOLUCION " & vbCrLf &
                  " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
                  " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
                  " WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf &
                  " " & condicionesDevolucion & "),0) AS PRECIOVENTA, " & vbCrLf & vbCrLf &
                  " ISNULL((SELECT ISNULL((SUM(VD.CANTIDADDEVUELTA)), 0) FROM DEVOLUCION V" & vbCrLf &
                  " INNER JOIN DEVOLUCIONDETALLE VD ON VD.CODDEVOLUCION = V.CODDEVOLUCION " & vbCrLf &
                  " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
                  " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
                  " WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf &
                  " " & condicionesDevolucion & "),0) AS CANTIDADDEVUELTA, " & vbCrLf & vbCrLf &
                  " ISNULL((SELECT ISNULL((SUM(ROUND(VD.IMPORTELINEA,0))), 0) FROM DEVOLUCION V " & vbCrLf &
                  " INNER JOIN DEVOLUCIONDETALLE VD ON VD.CODDEVOLUCION = V.CODDEVOLUCION " & vbCrLf &
                  " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
                  " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
                  " WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf &
                  " " & condicionesDevolucion & "),0) AS TOTALIMPORTEDEVUELTO, I.COHEFICIENTE " & vbCrLf & vbCrLf &
                  " FROM PRODUCTOS P INNER JOIN FAMILIA F ON P.CODFAMILIA = F.CODFAMILIA " & vbCrLf &
                  " INNER JOIN IVA I ON I.CODIVA = P.CODIVA " & vbCrLf &
                  " WHERE P.CODEMPRESA = " & empCodigo & vbCrLf &
                  " AND F.NUMFAMILIA = '001' " & vbCrLf &
                  " AND P.CODPRODUCTO IN (SELECT VD.CODPRODUCTO FROM DEVOLUCIONDETALLE VD " & vbCrLf &
                  " INNER JOIN DEVOLUCION V ON VD.CODDEVOLUCION = V.CODDEVOLUCION " & vbCrLf &
                  " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
                  " WHERE V.CODDEVOLUCION > 0  " & condicionesDevolucion & ") " & vbCrLf &
                  " ORDER BY DESPRODUCTO "

            ' sqlc1 is still open from the meter section, so Abrir returns at once; the timeout
            ' and the six parameters also carry over on cmd1.
            ser.Abrir(sqlc1)
            cmd1.Connection = sqlc1
            cmd1.CommandText = sql
            dr1 = cmd1.ExecuteReader()

            Do While dr1.Read()
                ' Return rows carry Campo3 "1", the description in Campo1, the barcode in Campo4,
                ' the returned quantity in Numero1, the returned amount (each line rounded to
                ' whole units before summing) in Numero2 and the last cost, 0 when NULL, in
                ' Numero5.
                row = ds.Tables("Detalle").NewRow()
                row("Campo1") = dr1("DESCRIPCION")
                row("Campo2") = cajaanterior
                row("Campo3") = "1"
                row("Campo4") = dr1("CODIGOBARRA")
                row("Campo5") = sucursal
                row("Campo6") = fechaInforme
                row("Campo7") = cotizOriginal
                row("Numero1") = dr1("CANTIDADDEVUELTA")
                row("Numero2") = dr1("TOTALIMPORTEDEVUELTO")
                coeficiente = dr1("COHEFICIENTE")
                precioVenta = dr1("PRECIOVENTA")
                ' Unit price with the IVA coefficient applied, divided by cotizacion and rounded
                ' to canDecimales. Example: coefficient 1.1, price 1000, cotizacion "1" and 0
                ' decimals give 1100.
                row("Numero3") = Math.Round(((coeficiente * precioVenta) / cotizacion), canDecimales)
                row("Numero5") = dr1("ULTIMOCOSTO")
                ds.Tables("Detalle").Rows.Add(row)
            Loop

            dr1.Close()

            '============Terminar gasooil lubri================================

            Dim totalImporteContado As Decimal = 0
            ' totalImporteRemises is an Integer, so each addition of a Decimal discount is
            ' converted back with banker's rounding: a running 2.5 becomes 2 and 3.5 becomes 4,
            ' and a sum above 2,147,483,647 throws an OverflowException into the Catch.
            ' totalImporteContado is a Decimal and keeps fractions.
            Dim totalImporteRemises As Integer = 0
            Dim UltimoCierre As Integer = 0
            inicio = True

            codCaja = funcion.Validar_Tabla("NUMCAJA", "CAJA", "NUMEROCAJA", desdeCaja, empCodigo)

            ' codSucursal1 is pasted into the stock query as a number, both as the branch of the
            ' PRECIO fallback price and as the branch passed to the stock function.
            Dim codSucursal1 As Long = funcion.Validar_Tabla("Codsucursal", "CAJA", "NUMEROCAJA", desdeCaja, empCodigo)
            Dim Tipofecha As Long = funcion.Validar_Tabla("CODTURNO", "TURNO", "RTRIM(DESTURNO)", desdeTurno.Trim, empCodigo)
            ' DATEDIFF(DD, 1, d) counts days from day 1 of the datetime base to d; compared with
            ' FECAPERTURA, that integer converts back as the base plus that many days, which is
            ' the day before d with the time dropped. Example: d at base + 10 days gives 9, read
            ' as base + 9 days.
            sql = " DECLARE @UltimaFechaAnterior AS DATETIME" & vbCrLf &
                  " DECLARE @UltimaAperturaAnteriro as NUMERIC" & vbCrLf &
                  " SET @UltimaFechaAnterior = (SELECT MAX(FECAPERTURA) FROM CAJAAPERTURA CA " & vbCrLf &
                  "                           INNER JOIN CAJA C ON C.NUMCAJA= CA.NUMCAJA" & vbCrLf &
                  "                           WHERE FECAPERTURA = @desdeFecha AND C.NUMEROCAJA = @desdeCaja )" & vbCrLf &
                  "SET @UltimaAperturaAnteriro = ISNULL((SELECT MAX(NUMAPERTURA) FROM CAJAAPERTURA CA" & vbCrLf &
                  "								INNER JOIN TURNO T ON T.CODTURNO = CA.CODTURNO" & vbCrLf &
                  "                               INNER JOIN CAJA C ON C.NUMCAJA = CA.NUMCAJA" & vbCrLf &
                  "								WHERE FECAPERTURA = @UltimaFechaAnterior " & vbCrLf &
                  "								AND INDICE = (SELECT MAX(INDICE) " & vbCrLf &
                  "												FROM CAJAAPERTURA CA1 " & vbCrLf &
                  "												INNER JOIN TURNO T ON T.CODTURNO = CA.CODTURNO " & vbCrLf &
                  "												WHERE FECAPERTURA = @UltimaFechaAnterior AND CA1.NUMCAJA = C.NUMCAJA AND NUMAPERTURA < @numapertura)" & vbCrLf &
                  "								AND NUMEROCAJA = @desdeCaja AND NUMAPERTURA < @numapertura)," & vbCrLf &
                  "                               (SELECT MAX(NUMAPERTURA) FROM CAJAAPERTURA CA" & vbCrLf &
                  "								INNER JOIN TURNO T ON T.CODTURNO = CA.CODTURNO" & vbCrLf &
                  "                               INNER JOIN CAJA C ON C.NUMCAJA = CA.NUMCAJA" & vbCrLf &
                  "								WHERE FECAPERTURA = DATEDIFF(DD,1,@UltimaFechaAnterior) " & vbCrLf &
                  "								AND INDICE = (SELECT MAX(INDICE) " & vbCrLf &
                  "												FROM CAJAAPERTURA CA1 " & vbCrLf &
                  "												INNER JOIN TURNO T ON T.CODTURNO = CA.CODTURNO " & vbCrLf &
                  "												WHERE FECAPERTURA = DATEDIFF(DD,1,@UltimaFechaAnterior) AND CA1.NUMCAJA = C.NUMCAJA AND NUMAPERTURA < @numapertura)" & vbCrLf &
                  "								AND NUMEROCAJA = @desdeCaja AND NUMAPERTURA < @numapertura)" & vbCrLf &
                  ")" & vbCrLf &
                  " SELECT P.CODPRODUCTO,REPLICATE('0',25-LEN(RTRIM(P.CODIGOBARRA)))+LTRIM(RTRIM(P.CODIGOBARRA)) AS CODIGOBARRAORDEN, " & vbCrLf &
                  " RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, RTRIM(P.DESPRODUCTO) AS DESCRIPCION, " & vbCrLf &
                  " ISNULL(P.ULTIMOCOSTO,0) AS ULTIMOCOSTO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION, " & vbCrLf &
                  " /*ISNULL((SELECT ISNULL((MAX(VD.PRECIOVENTALISTA)), 0) FROM VENTAS V " & vbCrLf &
                  " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf &
                  " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
                  " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
                  " WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf &
                  " AND V.ESTADO = 0 " & vbCrLf &
                  " " & condicionesVenta & "),0) AS PRECIOVENTA,*/" & vbCrLf & vbCrLf &
                  " ISNULL((SELECT (MAX(VD.PRECIOVENTALISTA)) FROM VENTAS V " & vbCrLf &
                  " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf &
                  " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
                  " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
                  " WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf &
                  " AND V.ESTADO = 0 " & vbCrLf &
                  " " & condicionesVenta & "),  " & vbCrLf &
                  " (Select ISNULL((MAX(PV.PRECIOVENTA)), 0)  " & vbCrLf &
                  "  FROM PRECIO PV   " & vbCrLf &
                  "   WHERE(PV.CODPRODUCTO = P.CODPRODUCTO)  " & vbCrLf &
                  "  AND PV.CODSUCURSAL= " & codSucursal1 & " )  " & vbCrLf &
                  "  ) AS PRECIOVENTA, " & vbCrLf &
                  " ISNULL((SELECT ISNULL((MAX(VD.PRECIOVENTALISTA)), 0) FROM EXPEDICION V " & vbCrLf &
                  " INNER JOIN EXPEDICIONDETALLE VD ON VD.CODEXPEDICION = V.CODEXPEDICION " & vbCrLf &
                  " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
                  " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
                  " WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf &
                  " AND V.ESTADO = 0 " & vbCrLf &
                  " " & condicionesExpedicion & "),0) AS PRECIOVENTAEXP, " & vbCrLf & vbCrLf &
                  " ISNULL((SELECT ISNULL((SUM(VD.CANTIDADVENTA)), 0) FROM VENTAS V " & vbCrLf &
                  " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf &
                  " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
                  " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
                  " WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf &
                  " AND V.ESTADO = 0 AND V.MODALIDADPAGO = 1 " & vbCrLf &
                  " AND V.CODVENTA NOT IN (SELECT CODVENTA FROM VENTASEXPEDICION) " & vbCrLf &
                  " " & condicionesVenta & "),0) AS CANTIDADCREDITOVENTA, " & vbCrLf &
                  " /* NO SE UTILIZAN ESTOS 2 BLOQUES " & vbCrLf &
                  " ISNULL((SELECT ISNULL((SUM(VD.CANTIDADDEVUELTA)), 0) FROM DEVOLUCION V " & vbCrLf &
                  " INNER JOIN DEVOLUCIONDETALLE VD ON VD.CODDEVOLUCION = V.CODDEVOLUCION " & vbCrLf &
                  " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
                  " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
                  " LEFT OUTER JOIN VENTAS VE ON VE.CODVENTA = V.CODVENTA " & vbCrLf &
                  " WHERE PR.CODPRODUCTO = P.CODPRODUCTO AND V.ESTADO = 0 and VE.MODALIDADPAGO = 1 " & vbCrLf &
                  " " & condicionesDevolucion & "),0) AS CANTIDADDEVUELTACREDITO, " & vbCrLf & vbCrLf & vbCrLf &
                  " ISNULL((SELECT ISNULL((SUM(VD.IMPORTELINEA)), 0) FROM DEVOLUCION V " & vbCrLf &
                  " INNER JOIN DEVOLUCIONDETALLE VD ON VD.CODDEVOLUCION = V.CODDEVOLUCION " & vbCrLf &
                  " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
                  " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
                  " LEFT OUTER JOIN VENTAS VE ON VE.CODVENTA = V.CODVENTA " & vbCrLf &
                  " WHERE PR.CODPRODUCTO = P.CODPRODUCTO AND V.ESTADO = 0 and VE.MODALIDADPAGO = 1 " & vbCrLf &
                  " " & condicionesDevolucion & "),0) AS TOTALIMPORTEDEVUELTOCREDITO, " & vbCrLf &
                  " */ " & vbCrLf &
                  " ISNULL((SELECT ISNULL((SUM(VD.CANTIDAD)), 0) FROM EXPEDICION V " & vbCrLf &
                  " INNER JOIN EXPEDICIONDETALLE VD ON VD.CODEXPEDICION = V.CODEXPEDICION " & vbCrLf &
                  " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
                  " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
                  " WHERE PR.CODPRODUCTO = P.CODPRODUCTO AND V.MODALIDADPAGO = 1 AND V.MODALIDADPAGO = 1 " & vbCrLf &
                  " " & condicionesExpedicion & "),0) AS CANTIDADCREDITOEXPEDICION, " & vbCrLf & vbCrLf &
                  " ISNULL((SELECT ISNULL((SUM(VD.CANTIDADVENTA)), 0) FROM VENTAS V" & vbCrLf &
                  " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf &
                  " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
                  " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
                  " WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf &
                  " AND V.ESTADO = 0 AND V.MODALIDADPAGO = 0 " & vbCrLf &
                  " AND V.CODVENTA NOT IN (SELECT CODVENTA FROM VENTASEXPEDICION) " & vbCrLf &
                  " " & condicionesVenta & "),0) AS CANTIDADCONTADOVENTA, " & vbCrLf & vbCrLf &
                  " ISNULL((SELECT ISNULL((SUM(ROUND(VD.IMPORTELINEA,0))), 0) FROM VENTAS V" & vbCrLf &
                  " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf &
                  " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
                  " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
                  " WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf &
                  " AND V.ESTADO = 0 AND V.MODALIDADPAGO = 1 " & vbCrLf &
                  " AND V.CODVENTA NOT IN (SELECT CODVENTA FROM VENTASEXPEDICION) " & vbCrLf &
                  " " & condicionesVenta & "),0) AS TOTALIMPORTECREDITO, " & vbCrLf & vbCrLf &
                  " ISNULL((SELECT ISNULL((SUM(ROUND(VD.IMPORTELINEA,0))), 0) FROM EXPEDICION V " & vbCrLf &
                  " INNER JOIN EXPEDICIONDETALLE VD ON VD.CODEXPEDICION = V.CODEXPEDICION " & vbCrLf &
                  " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
                  " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
                  " WHERE PR.CODPRODUCTO = P.CODPRODUCTO AND V.MODALIDADPAGO = 1 " & vbCrLf &
                  " " & condicionesExpedicion & "),0) AS TOTALIMPORTECREDITOEXPEDICION, " & vbCrLf & vbCrLf &
                  " ISNULL((SELECT ISNULL((SUM(ROUND(VD.IMPORTELINEA,0))), 0) FROM VENTAS V " & vbCrLf &
                  " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf &
                  " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
                  " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
                  " WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf &
                  " AND V.ESTADO = 0 AND V.MODALIDADPAGO = 0 " & vbCrLf &
                  " AND V.CODVENTA NOT IN (SELECT CODVENTA FROM VENTASEXPEDICION) " & vbCrLf &
                  " " & condicionesVenta & "),0) AS TOTALIMPORTECONTADO, I.COHEFICIENTE, " & vbCrLf & vbCrLf &
                  " ISNULL((SELECT ISNULL((SUM(ROUND(VD.IMPORTELINEA*VD.DESCUENTO/100,0))), 0) FROM EXPEDICION V " & vbCrLf &
                  " INNER JOIN EXPEDICIONDETALLE VD ON VD.CODEXPEDICION = V.CODEXPEDICION " & vbCrLf &
                  " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
                  " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
                  " WHERE PR.CODPRODUCTO = P.CODPRODUCTO AND V.MODALIDADPAGO = 1 " & vbCrLf &
                  " " & condicionesExpedicion & "),0) AS TOTALIMPORTEDESCUENTOEXPEDICION, " & vbCrLf & vbCrLf &
                  " ISNULL((SELECT ISNULL(SUM(VD.IMPORTEDESCUENTO),0) FROM VENTAS V " & vbCrLf &
                  " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf &
                  " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
                  " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
                  " WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf &
                  " AND V.ESTADO = 0 /*AND V.MODALIDADPAGO = 0*/ " & vbCrLf &
                  " AND V.CODVENTA NOT IN (SELECT CODVENTA FROM VENTASEXPEDICION) " & vbCrLf &
                  " " & condicionesVenta & "),0) AS TOTALIMPORTEDESCUENTOVENTA, " & vbCrLf & vbCrLf &
                  " ISNULL((SELECT ISNULL(SUM(VD.IMPORTEDESCUENTO),0) FROM VENTAS V " & vbCrLf &
                  " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf &
                  " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
                  " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
                  " WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf &
                  " AND V.ESTADO = 0 AND V.MODALIDADPAGO = 0 " & vbCrLf &
                  " AND V.CODVENTA NOT IN (SELECT CODVENTA FROM VENTASEXPEDICION) " & vbCrLf &
                  " " & condicionesVenta & "),0) AS TOTALIMPORTEDESCUENTOVENTA_CONTADO, " & vbCrLf & vbCrLf &
                  "ISNULL((SELECT ISNULL(SUM(ID.CANTIDAD),0) FROM INVENTARIO I " & vbCrLf &
                  "       INNER JOIN INVENTARIODETALLE ID ON ID.CODINVENTARIO = I.CODINVENTARIO" & vbCrLf &
                  "       INNER JOIN CAJA CA ON CA.NUMCAJA= I.NUMCAJA" & vbCrLf &
                  "       WHERE ID.CODPRODUCTO = P.CODPRODUCTO  " & vbCrLf &
                  "       AND I.NUMAPERTURA = @UltimaAperturaAnteriro /*(SELECT MAX(NUMAPERTURA)" & vbCrLf &
                  "		                    FROM CAJAAPERTURA C1  " & vbCrLf &
                  "		                    WHERE C1.NUMCAJA = CA.NUMCAJA AND C1.NUMAPERTURA <> @numapertura" & vbCrLf &
                  "		                    AND FECAPERTURA = (SELECT MAX(FECAPERTURA) " & vbCrLf &
                  "                                               FROM CAJAAPERTURA" & vbCrLf &
                  "		                                        WHERE FECAPERTURA <= ( CASE WHEN " & Tipofecha & " = 1 THEN DATEADD(DAY,-1, CAST(@hastaFecha AS DATETIME)) ELSE  @hastaFecha END)*/  " & vbCrLf &
                  " /*FECAPERTURA <= @hastaFecha " & vbCrLf &
                  "                                               AND NUMCAJA = CA.NUMCAJA AND NUMAPERTURA <> @numapertura))*/" & vbCrLf &
                  "		" & condicionesInventarioInicial & "),0) AS MEDICION_INICIAL," & vbCrLf &
                  "" & vbCrLf &
                  "       /*AND I.NUMAPERTURA =(SELECT MAX(NUMAPERTURA) " & vbCrLf &
                  "                           FROM CAJAAPERTURA C1  " & vbCrLf &
                  "                           WHERE C1.NUMCAJA = CA.NUMCAJA AND C1.NUMAPERTURA <> @numapertura" & vbCrLf &
                  "                           AND FECAPERTURA <= @hastaFecha)" & vbCrLf &
                  "       " & condicionesInventarioInicial & " ),0) AS MEDICION_INICIAL,*/" & vbCrLf &
                  "" & vbCrLf &
                  "ISNULL((SELECT ISNULL(SUM(ID.CANTIDAD),0) FROM INVENTARIO I " & vbCrLf &
                  "       INNER JOIN INVENTARIODETALLE ID ON ID.CODINVENTARIO = I.CODINVENTARIO" & vbCrLf &
                  "       INNER JOIN CAJA CA ON CA.NUMCAJA= I.NUMCAJA" & vbCrLf &
                  "       INNER JOIN TURNO TU ON TU.CODTURNO= I.CODTURNO" & vbCrLf &
                  "       WHERE ID.CODPRODUCTO = P.CODPRODUCTO" & vbCrLf &
                  "       " & condicionesInventarioFinal & " ),0) AS MEDICION_FINAL,  " & vbCrLf &
                  "ISNULL((SELECT ISNULL(SUM(ID.CANTIDADCOMPRA),0) FROM COMPRAS I " & vbCrLf &
                  "       INNER JOIN COMPRASDETALLE ID ON ID.CODCOMPRA = I.CODCOMPRA" & vbCrLf &
                  "       INNER JOIN CAJA C ON C.NUMCAJA= I.NUMCAJA" & vbCrLf &
                  "       INNER JOIN TURNO TU ON TU.CODTURNO= I.CODTURNO" & vbCrLf &
                  "       LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = i.NUMAPERTURA " & vbCrLf &
                  "       WHERE ID.CODPRODUCTO = P.CODPRODUCTO" & vbCrLf &
                  "       " & condicionesCompras & " ),0) AS CANTIDADCOMPRADA, " & vbCrLf &
                  "ISNULL((SELECT ISNULL(SUM(ID.CANTIDADTRANFERENCIA),0) FROM TRANFERENCIA V " & vbCrLf &
                  "       INNER JOIN TRANSFERENCIASDETALLE ID ON ID.CODTRANSFERENCIA = V.CODTRANSFERENCIA" & vbCrLf &
                  "       INNER JOIN CAJA C ON C.NUMCAJA= V.NUMCAJA_DESTINO " & vbCrLf &
                  "       INNER JOIN TURNO TU ON TU.CODTURNO= V.CODTURNO_DESTINO " & vbCrLf &
                  "       WHERE ID.CODPRODUCTO = P.CODPRODUCTO AND V.SUCURSALDESTINO = C.CODSUCURSAL " & vbCrLf &
                  "       " & condicionesTransferencia & " ),0) AS CANTIDADTRANSFERIDA_ENTRADA, " & vbCrLf &
                  "ISNULL((SELECT ISNULL(SUM(ID.CANTIDADTRANFERENCIA),0) FROM TRANFERENCIA V " & vbCrLf &
                  "       INNER JOIN TRANSFERENCIASDETALLE ID ON ID.CODTRANSFERENCIA = V.CODTRANSFERENCIA" & vbCrLf &
                  "       INNER JOIN CAJA C ON C.NUMCAJA= V.NUMCAJA" & vbCrLf &
                  "       INNER JOIN TURNO TU ON TU.CODTURNO= V.CODTURNO" & vbCrLf &
                  "       WHERE ID.CODPRODUCTO = P.CODPRODUCTO AND V.CODSUCURSAL = C.CODSUCURSAL " & vbCrLf &
                  "       " & condicionesTransferencia & " ),0) AS CANTIDADTRANSFERIDA_SALIDA, " & vbCrLf &
                  "(SELECT DBO.[FN_STOCK_SUCURSAL](" & codSucursal1 & ",P.CODPRODUCTO,@hastaFecha)) AS STOCK_A_LA_FECHA" & vbCrLf & vbCrLf &
                  "FROM PRODUCTOS P  " & vbCrLf &
                  "INNER JOIN FAMILIA F ON P.CODFAMILIA = F.CODFAMILIA " & vbCrLf &
                  "INNER JOIN IVA I ON I.CODIVA = P.CODIVA " & vbCrLf &
                  "WHERE P.CODEMPRESA = " & empCodigo & vbCrLf &
                  "AND F.NUMFAMILIA = '001' " & vbCrLf &
                  "ORDER BY DESPRODUCTO "

            ' One row per family '001' product of the company, ordered by description. The credit
            ' and cash sale sums take only ESTADO 0 sales and leave out sales listed in
            ' VENTASEXPEDICION, while the expedition sums come from the expedition lines.
            ' PRECIOVENTA is the highest list price sold under condicionesVenta, else the highest
            ' PRECIO price of the branch, else 0.
            ser.Abrir(sqlc1)
            cmd1.Connection = sqlc1
            cmd1.CommandText = sql

            dr1 = cmd1.ExecuteReader()
            Dim contadoVenta As Decimal = 0
            Dim totalImporteLubrTipo_Gasoleo As Decimal = 0
            Dim precioVentaProducto As Decimal = 0
            Dim totalDescuentoContado As Decimal = 0
            Dim RemisesLubricante As Decimal = 0
            Dim TotalStock As Decimal = 0
            Do While dr1.Read()
                ' Products whose STOCK_A_LA_FECHA, the value of dbo.FN_STOCK_SUCURSAL for the
                ' branch, the product and @hastaFecha, is 0 get no row, even when they were sold
                ' or counted in the period.
                If Not dr1("STOCK_A_LA_FECHA") = 0 Then
                    row = ds.Tables("Detalle").NewRow()
                    row("Campo1") = dr1("DESCRIPCION")
                    row("Campo2") = cajaanterior
                    row("Campo3") = "2"
                    row("Campo4") = dr1("CODIGOBARRA")
                    row("Campo5") = sucursal
                    row("Campo6") = fechaInforme
                    row("Campo7") = cotizOriginal

                    codProductoVenta = dr1("CODPRODUCTO")

                    ' Numero1 and Numero4 add credit sales and credit expeditions (MODALIDADPAGO
                    ' 1), as quantity and as amount; the amounts add lines each rounded to whole
                    ' units.
                    row("Numero1") = dr1("CANTIDADCREDITOVENTA") + dr1("CANTIDADCREDITOEXPEDICION")

                    row("Numero4") = dr1("TOTALIMPORTECREDITO") + dr1("TOTALIMPORTECREDITOEXPEDICION")
                    cantidadCreditoVenta = dr1("CANTIDADCREDITOVENTA") + dr1("CANTIDADCREDITOEXPEDICION")
                    ' contadoVenta and totalImporteContado accumulate the same column and so
                    ' always end equal; the first goes into the Cabecera Numero17 together with
                    ' the cash discounts, the second into Numero6.
                    contadoVenta = contadoVenta + dr1("TOTALIMPORTECONTADO")
                    row("Numero28") = dr1("TOTALIMPORTECONTADO")
                    totalImporteContado = totalImporteContado + dr1("TOTALIMPORTECONTADO")

                    row("Numero21") = dr1("MEDICION_INICIAL")

                    row("Numero22") = dr1("MEDICION_FINAL")
                    ' Numero18 adds the sale discounts of every payment mode to the credit
                    ' expedition discounts, each expedition line giving ROUND(IMPORTELINEA *
                    ' DESCUENTO / 100, 0), so 20000 at 5 gives 1000. Only the cash sale discounts
                    ' go into totalImporteRemises.
                    row("Numero18") = dr1("TOTALIMPORTEDESCUENTOVENTA") + dr1("TOTALIMPORTEDESCUENTOEXPEDICION")
                    totalImporteRemises = totalImporteRemises + dr1("TOTALIMPORTEDESCUENTOVENTA_CONTADO")
                    coeficiente = dr1("COHEFICIENTE")
                    ' PRECIOVENTA already falls back to the branch price, so the expedition price
                    ' is used only when both are missing or 0.
                    If dr1("PRECIOVENTA") > 0 Then
                        precioVenta = dr1("PRECIOVENTA")
                    Else
                        precioVenta = dr1("PRECIOVENTAEXP")
                    End If
                    ' Numero3 is the unit price with the IVA coefficient, divided by cotizacion
                    ' and rounded as in the returns section; Numero5 is the last cost, 0 when
                    ' NULL.
                    row("Numero3") = Math.Round(((coeficiente * precioVenta) / cotizacion), canDecimales)

                    row("Numero5") = dr1("ULTIMOCOSTO")

                    If dr1("CODIGOBARRA") = "5" Then
                        codigoBarra = dr1("CODIGOBARRA")
                    End If
                    ' Both sums restart at 0 for each product before the scan.
                    cantGasoleo = 0
                    total_gasoleo = 0
                    Dim H2 As Long

                    ' Linear scan of dtGasoil for this product, summing its meters' dispensed
                    ' quantities and amounts, so the work grows with products times readings.
                    ' Column names here differ in case from their definitions, which works because
                    ' DataTable name lookups ignore case when there is no exact match.
                    For H2 = 0 To dtGasoil.Rows.Count - 1
                        Dim comparar_gasoleo As Double = dtGasoil.Rows(H2)("CODPRODUCTO")
                        Dim comparar_gasoleo2 As Double = dr1("CODPRODUCTO")

                        If dtGasoil.Rows(H2)("CODPRODUCTO") = dr1("CODPRODUCTO") Then
                            cantGasoleo = cantGasoleo + dtGasoil.Rows(H2)("cantidad")
                            total_gasoleo = total_gasoleo + dtGasoil.Rows(H2)("TotalImporte")
                        End If
                    Next
                    ' Numero2 is the quantity the meters dispensed minus the credit sale quantity.
                    ' Example: 280 dispensed and 80 sold on credit give 200.
                    row("Numero2") = cantGasoleo - dr1("CANTIDADCREDITOVENTA")

                    totalImporteLubrTipo_Gasoleo = dr1("CANTIDADCREDITOVENTA")
                    ' Numero6 prices that quantity at the query's PRECIOVENTA as read, with no
                    ' coefficient and no cotizacion, rounded to whole units.
                    row("Numero6") = Math.Round(((cantGasoleo - dr1("CANTIDADCREDITOVENTA")) * dr1("PRECIOVENTA")), 0)

                    importeCantidadCreditoVenta = Math.Round(((cantGasoleo - dr1("CANTIDADCREDITOVENTA")) * dr1("PRECIOVENTA")), 0)
                    precioVentaProducto = dr1("PRECIOVENTA")
                    row("Numero24") = dr1("TOTALIMPORTEDESCUENTOVENTA_CONTADO")
                    totalDescuentoContado = dr1("TOTALIMPORTEDESCUENTOVENTA_CONTADO")

                    ' The cash sale discount comes off afterwards. Example: 200 * 7350 =
                    ' 1,470,000, less a discount of 15,000, leaves 1,455,000.
                    row("Numero6") = row("Numero6") - row("Numero24")

                    RemisesLubricante = row("Numero6")
                    ' Numero25 is the quantity bought under condicionesCompras. Numero26 counts
                    ' transfers joined by their destination box and turn whose destination branch
                    ' is that box's branch, Numero27 those joined by their origin box and turn
                    ' whose origin branch is that box's branch, so condicionesTransferencia
                    ' applies to the destination side for entries and the origin side for exits.
                    row("Numero25") = dr1("CANTIDADCOMPRADA")
                    row("Numero26") = dr1("CANTIDADTRANSFERIDA_ENTRADA")
                    row("Numero27") = dr1("CANTIDADTRANSFERIDA_SALIDA")

                    ds.Tables("Detalle").Rows.Add(row)

                End If

            Loop


            dr1.Close()

            sql = ""
            ' Deposits are CREDITOS rows reached through CAJAEGRESOS.CODCREDITO, the same egress
            ' rows the expense section leaves out with CODCREDITO IS NULL. Tables are joined with
            ' commas and the join conditions sit in WHERE, beside condicionesDepositos, which may
            ' use B, CR, M, TC, CE, C and TU. IMPORTEINFORME is (IMPORTE + EFECTIVO) *
            ' COTIZACION1: 1,000,000 + 200,000 at rate 1 gives 1,200,000.
            sql = " SELECT 5 AS MOVIMIENTO, CR.NUMDEPOSITO, 'CHEQUES' AS OBSERVACION, '' as NUMESTADO, " & vbCrLf &
             " CONVERT(VARCHAR(10), CR.FECHA, 103) AS FECHA, " & vbCrLf &
             " CAST(CR.FECHA AS DATETIME) AS FECHAORDEN, " & vbCrLf &
             " CAST(CR.FECGRA AS DATETIME) AS HORAORDEN, " & vbCrLf &
             " C.NUMCAJA AS NUMCAJA, isnull(RTRIM(C.NUMEROCAJA),'') AS CAJA, " & vbCrLf &
             " '' AS TIPO, '2 - CHEQUES EN CARTERA' AS CONCEPTO, " & vbCrLf &
             " CR.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & vbCrLf &
             " CR.IMPORTE+CR.EFECTIVO AS IMPORTE, (CR.IMPORTE+CR.EFECTIVO) * CR.COTIZACION1 AS IMPORTEINFORME, " & vbCrLf &
             " 0 AS NUMBOLETA, RTRIM(B.DESBANCO) AS DESBANCO " & vbCrLf &
             " FROM BANCO B, CREDITOS CR, MONEDA M, TIPOCREDITO TC, CAJAEGRESOS CE, CAJA C, TURNO TU " & vbCrLf &
             " WHERE CR.CODMONEDA=M.CODMONEDA AND CR.CODBANCO=B.CODBANCO AND CR.NUMCUENTA=CR.NUMCUENTA " & vbCrLf &
             " AND TC.CODTIPOCREDITO = CR.CODTIPOCREDITO AND " &
             " CR.CODEMPRESA = " & empCodigo & "  " &
             condicionesDepositos & " " & vbCrLf &
             " AND CR.CODCREDITO = CE.CODCREDITO AND CE.NUMCAJA = C.NUMCAJA " & vbCrLf &
             " AND TU.CODTURNO = CE.CODTURNO " & vbCrLf &
             " ORDER BY CAJA, MOVIMIENTO, CONCEPTO, NUMMONEDA "

            ' The deposit query has no fixed box, turn or date filter; those limits come only from
            ' condicionesDepositos.
            ser.Abrir(sqlc1)
            cmd1.Connection = sqlc1
            cmd1.CommandText = sql
            dr1 = cmd1.ExecuteReader()

            Do While dr1.Read()
                If Not IsDBNull(dr1("IMPORTEINFORME")) Then
                    row = ds.Tables("Detalle").NewRow()
                    row("Campo1") = dr1("NUMDEPOSITO")
                    row("Campo2") = cajaanterior
                    row("Campo3") = "3"
                    row("Campo4") = marca
                    row("Campo5") = sucursal
                    row("Campo6") = fechaInforme
                    row("Campo7") = cotizOriginal

                    ' Deposit rows carry Campo3 "3" and the deposit number in Campo1; rows with a
                    ' NULL amount are skipped, and the rest are divided by cotizacion and rounded
                    ' to canDecimales.
                    row("Numero1") = Math.Round(dr1("IMPORTEINFORME") / cotizacion, canDecimales)
                    ds.Tables("Detalle").Rows.Add(row)
                End If

            Loop

            dr1.Close()

            inicio = True
            codCaja = funcion.Validar_Tabla("NUMCAJA", "CAJA", "NUMEROCAJA", desdeCaja, empCodigo)
            ' Products of any family but '001' that appear in a matching sale or expedition. With
            ' no WHERE keyword, the company, family and product filters sit in the ON clause of
            ' the IVA join, which for an inner join filters rows the same way. Unlike the stock
            ' query, the expedition sums here have no MODALIDADPAGO filter, and the sale discount
            ' is ROUND(IMPORTELINEA * [DESC] / 100, 0) over cash sales only. Families '002' and
            ' '011' are reported as LUBRICANTE, every other as OTRO.
            sql = " SELECT (CASE F.NUMFAMILIA " & vbCrLf &
             "               WHEN '002' THEN 'LUBRICANTE'/*LUBRICANTES*/ " & vbCrLf &
             "               WHEN '011' THEN 'LUBRICANTE'/*VARIOS ESTACION*/ " & vbCrLf &
             "               ELSE 'OTRO' END) TIPOPRODUCTO, " & vbCrLf &
             " RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, RTRIM(P.DESPRODUCTO) AS DESCRIPCION, " & vbCrLf &
             " ISNULL(P.ULTIMOCOSTO,0) AS ULTIMOCOSTO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION, " & vbCrLf &
             " ISNULL((SELECT ISNULL((MAX(VD.PRECIOVENTALISTA)), 0) FROM VENTAS V " & vbCrLf &
             "           INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf &
             "           INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
             "           INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
             "           INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
             "           LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
             "           WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf &
             "           AND V.ESTADO = 0 " & vbCrLf &
             " " & condicionesVenta & "),0) AS PRECIOVENTA, " & vbCrLf & vbCrLf &
             " ISNULL((SELECT ISNULL((MAX(VD.PRECIOVENTALISTA)), 0) FROM EXPEDICION V " & vbCrLf &
             "           INNER JOIN EXPEDICIONDETALLE VD ON VD.CODEXPEDICION = V.CODEXPEDICION " & vbCrLf &
             "           INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
             "           INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
             "           INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
             "           LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
             "           WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf &
             "           AND V.ESTADO = 0 " & vbCrLf &
             " " & condicionesExpedicion & "),0) AS PRECIOVENTAEXP, " & vbCrLf & vbCrLf &
             " ISNULL((SELECT ISNULL((SUM(VD.CANTIDADVENTA)), 0) FROM VENTAS V " & vbCrLf &
             "           INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf &
             "           INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
             "           INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
             "           INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
             "           LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
             "       WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf &
             "       AND V.ESTADO = 0 AND V.MODALIDADPAGO = 1 " & vbCrLf &
             "       AND V.CODVENTA NOT IN (SELECT CODVENTA FROM VENTASEXPEDICION) " & vbCrLf &
             " " & condicionesVenta & "),0) AS CANTIDADCREDITOVENTA, " & vbCrLf & vbCrLf &
             " ISNULL((SELECT ISNULL((SUM(VD.CANTIDAD)), 0) FROM EXPEDICION V " & vbCrLf &
             "           INNER JOIN EXPEDICIONDETALLE VD ON VD.CODEXPEDICION = V.CODEXPEDICION " & vbCrLf &
             "           INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
             "           INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
             "           INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
             "           LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
             "       WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf &
             " " & condicionesExpedicion & "),0) AS CANTIDADCREDITOEXPEDICION, " & vbCrLf & vbCrLf &
             " ISNULL((SELECT ISNULL((SUM(VD.CANTIDADVENTA)), 0) FROM VENTAS V" & vbCrLf &
             "           INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf &
             "           INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
             "           INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
             "           INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
             "           LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
             "       WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf &
             "       AND V.ESTADO = 0 AND V.MODALIDADPAGO = 0 " & vbCrLf &
             "       AND V.CODVENTA NOT IN (SELECT CODVENTA FROM VENTASEXPEDICION) " & vbCrLf &
             " " & condicionesVenta & "),0) AS CANTIDADCONTADOVENTA, " & vbCrLf & vbCrLf &
             " ISNULL((SELECT ISNULL((SUM(ROUND(VD.IMPORTELINEA,0))), 0) FROM VENTAS V" & vbCrLf &
             "           INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf &
             "           INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
             "           INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
             "           INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
             "           LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
             "       WHERE PR.CODPRODUCTO =  P.CODPRODUCTO " & vbCrLf &
             "       AND V.ESTADO = 0 AND V.MODALIDADPAGO = 1 " & vbCrLf &
             "       AND V.CODVENTA NOT IN (SELECT CODVENTA FROM VENTASEXPEDICION) " & vbCrLf &
             " " & condicionesVenta & "),0) AS TOTALIMPORTECREDITO, " & vbCrLf & vbCrLf &
             " ISNULL((SELECT ISNULL((SUM(ROUND(VD.IMPORTELINEA,0))), 0) FROM EXPEDICION V " & vbCrLf &
             "           INNER JOIN EXPEDICIONDETALLE VD ON VD.CODEXPEDICION = V.CODEXPEDICION " & vbCrLf &
             "           INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
             "           INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
             "           INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
             "           LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
             "       WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf &
             " " & condicionesExpedicion & "),0) AS TOTALIMPORTECREDITOEXPEDICION, " & vbCrLf & vbCrLf &
             " ISNULL((SELECT ISNULL((SUM(ROUND(VD.IMPORTELINEA,0))), 0) FROM VENTAS V " & vbCrLf &
             "           INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf &
             "           INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
             "           INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
             "           INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
             "           LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
             "       WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf &
             "       AND V.ESTADO = 0 AND V.MODALIDADPAGO = 0 " & vbCrLf &
             "       AND V.CODVENTA NOT IN (SELECT CODVENTA FROM VENTASEXPEDICION) " & vbCrLf &
             " " & condicionesVenta & "),0) AS TOTALIMPORTECONTADO, I.COHEFICIENTE, " & vbCrLf & vbCrLf &
             " ISNULL((SELECT ISNULL((SUM(ROUND(VD.IMPORTELINEA * VD.DESCUENTO/100,0))), 0) FROM EXPEDICION V " & vbCrLf &
             "           INNER JOIN EXPEDICIONDETALLE VD ON VD.CODEXPEDICION = V.CODEXPEDICION " & vbCrLf &
             "           INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
             "           INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
             "           INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
             "           LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
             "       WHERE PR.CODPRODUCTO = P.CODPRODUCTO AND V.MODALIDADPAGO = 1 " & vbCrLf &
             " " & condicionesExpedicion & "),0) AS TOTALIMPORTEDESCUENTOEXPEDICION, " & vbCrLf & vbCrLf &
             " ISNULL((SELECT ISNULL((SUM(ROUND(VD.IMPORTELINEA*VD.[DESC]/100,0))), 0) FROM VENTAS V " & vbCrLf &
             "           INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf &
             "           INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
             "           INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
             "           INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
             "           LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
             "       WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf &
             "       AND V.ESTADO = 0 AND V.MODALIDADPAGO = 0 " & vbCrLf &
             "       AND V.CODVENTA NOT IN (SELECT CODVENTA FROM VENTASEXPEDICION) " & vbCrLf &
             " " & condicionesVenta & "),0) AS TOTALIMPORTEDESCUENTOVENTA " & vbCrLf & vbCrLf &
             " FROM PRODUCTOS P " & vbCrLf &
             " INNER JOIN FAMILIA F ON P.CODFAMILIA = F.CODFAMILIA " & vbCrLf &
             " INNER JOIN IVA I ON I.CODIVA = P.CODIVA " & vbCrLf &
             " AND P.CODEMPRESA = " & empCodigo & vbCrLf &
             " /*AND (F.NUMFAMILIA = '002' /*LUBRICANTES*/ OR F.NUMFAMILIA = '011' /*VARIOS ESTACION*/  ) */" & vbCrLf &
             " AND F.NUMFAMILIA <> '001'" & vbCrLf &
             " AND (P.CODPRODUCTO IN (SELECT VD.CODPRODUCTO FROM VENTASDETALLE VD " & vbCrLf &
             " INNER JOIN VENTAS V ON VD.CODVENTA = V.CODVENTA " & vbCrLf &
             " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
             " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
             " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
             " WHERE V.ESTADO = 0  " & condicionesVenta & ") " & vbCrLf &
             " OR P.CODPRODUCTO IN (SELECT VD.CODPRODUCTO FROM EXPEDICIONDETALLE VD " & vbCrLf &
             "                       INNER JOIN EXPEDICION V ON VD.CODEXPEDICION = V.CODEXPEDICION " & vbCrLf &
             "                       INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
             "                       INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
             "                       LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
             "                       WHERE V.ESTADO = 0  " & condicionesExpedicion & ") ) " & vbCrLf &
             " ORDER BY DESPRODUCTO "

            ser.Abrir(sqlc1)
            cmd1.Connection = sqlc1
            cmd1.CommandText = sql
            dr1 = cmd1.ExecuteReader()

            Do While dr1.Read()
                row = ds.Tables("Detalle").NewRow()
                row("Campo1") = dr1("DESCRIPCION")
                row("Campo2") = cajaanterior
                ' LUBRICANTE products get Campo3 "4"; the rest get "8" and add their credit,
                ' credit expedition and cash amounts, less sale and expedition discounts, into
                ' totalImporteGasoleo, which becomes the Cabecera Numero1.
                If dr1("TIPOPRODUCTO") = "LUBRICANTE" Then
                    row("Campo3") = "4"
                Else
                    ' The name is written in capitals here; DataRow column lookups ignore case, so
                    ' this is the same Campo3 column.
                    row("CAMPO3") = "8"
                    ' Example: credit 50,000, credit expeditions 10,000 and cash 40,000 with 5,000
                    ' of discounts add 95,000.
                    totalImporteGasoleo = totalImporteGasoleo + (dr1("TOTALIMPORTECREDITO") + dr1("TOTALIMPORTECREDITOEXPEDICION") + dr1("TOTALIMPORTECONTADO") - (dr1("TOTALIMPORTEDESCUENTOVENTA") + dr1("TOTALIMPORTEDESCUENTOEXPEDICION")))
                End If
                row("Campo4") = dr1("CODIGOBARRA")
                row("Campo5") = sucursal
                row("Campo6") = fechaInforme
                row("Campo7") = cotizOriginal
                ' Numero1 and Numero4 hold credit quantity and amount, sales plus expeditions;
                ' Numero2 and Numero6 the cash sale quantity and amount; Numero19 the sale and
                ' expedition discounts.
                row("Numero1") = dr1("CANTIDADCREDITOVENTA") + dr1("CANTIDADCREDITOEXPEDICION")
                row("Numero2") = dr1("CANTIDADCONTADOVENTA")
                row("Numero4") = dr1("TOTALIMPORTECREDITO") + dr1("TOTALIMPORTECREDITOEXPEDICION")
                row("Numero6") = dr1("TOTALIMPORTECONTADO")
                row("Numero19") = dr1("TOTALIMPORTEDESCUENTOVENTA") + dr1("TOTALIMPORTEDESCUENTOEXPEDICION")
                coeficiente = dr1("COHEFICIENTE")
                ' Price, coefficient and cotizacion work as in the stock section, except that here
                ' PRECIOVENTA has no branch price fallback, so the expedition price is taken
                ' whenever no matching sale price exists.
                If dr1("PRECIOVENTA") > 0 Then
                    precioVenta = dr1("PRECIOVENTA")
                Else
                    precioVenta = dr1("PRECIOVENTAEXP")
                End If
                row("Numero3") = Math.Round(((coeficiente * precioVenta) / cotizacion), canDecimales)
                row("Numero5") = dr1("ULTIMOCOSTO")

                ds.Tables("Detalle").Rows.Add(row)

            Loop


            dr1.Close()

            inicio = True
            codCaja = funcion.Validar_Tabla("NUMCAJA", "CAJA", "NUMEROCAJA", desdeCaja, empCodigo)
            ' Cash expenses of the company with no CODCREDITO, filtered by condicionesEgreso,
            ' which may use C, S, CE, TE, M, CB, F, TU, CO, TC, TG and CA. IMPORTEINFORME is the
            ' amount at its rate less the TOTALDEVOLUCION of a return of the linked purchase, 0
            ' without one: 500 at rate 1 less 100 gives 400. That subquery must find at most one
            ' return per purchase, or SQL Server raises an error and control lands in the Catch.
            sql = "SELECT 2 AS MOVIMIENTO, " & vbCrLf &
                  "CONVERT(VARCHAR(10), CE.FECHAMOVIMIENTO, 103) AS FECHA, " & vbCrLf &
                  "CAST(CE.FECHAMOVIMIENTO AS DATETIME) AS FECHAORDEN, " & vbCrLf &
                  "(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & vbCrLf &
                  "CE.CODEGRESO AS NUMERO, CE.OBSERVACION AS OBSERVACION, " & vbCrLf &
                  "RTRIM(TE.NUMTIPOEGRESO) AS NUMCONCEPTO, RTRIM(TE.DESTIPOEGRESO) AS CONCEPTO, " & vbCrLf &
                  "CE.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & vbCrLf &
                  "CE.COTIZACION1 AS COTIZACION, CE.IMPORTE AS IMPORTE, " & vbCrLf &
                  "(CE.IMPORTE * CE.COTIZACION1)- ISNULL((SELECT TOTALDEVOLUCION FROM DEVOLUCIONCOMPRA X WHERE X.CODCOMPRA=CO.CODCOMPRA ),0) AS IMPORTEINFORME, " & vbCrLf &
                  "RTRIM(F.NUMFORCOBRO) AS NUMFORCOBRO, RTRIM(F.DESFORCOBRO) AS DESFORCOBRO, " & vbCrLf &
                  "ISNULL(RTRIM(TC.NUMTIPOCOMPRO),'') AS NUMTIPOCOMPRO, " & vbCrLf &
                  "ISNULL(RTRIM(CO.NUMCOMPRA),'') AS NUMCOMPRA, ISNULL(RTRIM(CE.CODCOMPRA),0) AS CODCOMPRA, " & vbCrLf &
                  "RTRIM(TE.NUMTIPOEGRESO) AS NUMCONCEPTO, RTRIM(TE.DESTIPOEGRESO) AS CONCEPTO, " & vbCrLf &
                  "ISNULL(RTRIM(TG.NUMTIPOGASTODET),'') AS NUMTIPOGASTODET, ISNULL(RTRIM(TG.DESTIPOGASTODET),'') AS DESTIPOGASTODET " & vbCrLf &
                  "FROM CAJA C " & vbCrLf &
                  " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf &
                  " INNER JOIN CAJAEGRESOS CE ON  C.NUMCAJA = CE.NUMCAJA " & vbCrLf &
                  " INNER JOIN TIPOEGRESO TE ON  CE.CODTIPOEGRESO = TE.CODTIPOEGRESO " & vbCrLf &
                  " INNER JOIN MONEDA M ON CE.CODMONEDA = M.CODMONEDA " & vbCrLf &
                  " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR" & vbCrLf &
                  " INNER JOIN TIPOFORMACOBRO F ON CE.CODFORCOBRO = F.CODFORCOBRO " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = CE.CODTURNO " & vbCrLf &
                  " LEFT OUTER JOIN COMPRAS CO ON CO.CODCOMPRA = CE.CODCOMPRA " & vbCrLf &
                  " LEFT OUTER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = CO.CODCOMPROBANTE " & vbCrLf &
                  " LEFT OUTER JOIN TIPOGASTODET TG ON TG.CODTIPOGASTODET = CO.CODTIPOGASTODET " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = CE.NUMAPERTURA " & vbCrLf &
                  "WHERE CE.CODEMPRESA = " & empCodigo & " AND CODCREDITO IS NULL " & vbCrLf &
                  "" & condicionesEgreso & " " & vbCrLf &
                  "ORDER BY FECHAORDEN, CAJA, NUMFORCOBRO, MOVIMIENTO, NUMERO"

            ser.Abrir(sqlc1)
            cmd1.Connection = sqlc1
            cmd1.CommandText = sql
            dr1 = cmd1.ExecuteReader()

            Do While dr1.Read()
                row = ds.Tables("Detalle").NewRow()
                ' Expense rows carry Campo3 "5", the date as dd/mm/yyyy text in Campo1 and an
                ' empty Campo2; they come ordered by date, box, payment form and expense number.
                row("Campo1") = dr1("FECHA")
                row("Campo2") = ""
                row("Campo3") = "5"
                ' An expense without a purchase reads CODCOMPRA as 0 and shows its expense type;
                ' one tied to a purchase shows the purchase's detailed expense type instead, or ""
                ' when the purchase has none.
                If dr1("CODCOMPRA") = 0 Then
                    row("Campo4") = dr1("NUMCONCEPTO")
                    row("Campo5") = dr1("CONCEPTO")
                Else
                    row("Campo4") = dr1("NUMTIPOGASTODET")
                    row("Campo5") = dr1("DESTIPOGASTODET")
                End If
                ' Campo8 is the purchase's comprobante type number, "" when there is none.
                row("Campo8") = dr1("NUMTIPOCOMPRO")
                ' Campo6 joins comprobante type and purchase number, giving " - " for an expense
                ' without a purchase. Numero7 is the amount as returned, not divided by
                ' cotizacion.
                row("Campo6") = dr1("NUMTIPOCOMPRO") + " - " + dr1("NUMCOMPRA")
                row("Campo7") = dr1("OBSERVACION")
                row("Numero7") = dr1("IMPORTEINFORME")

                ds.Tables("Detalle").Rows.Add(row)

            Loop

            dr1.Close()

            inicio = True
            codCaja = funcion.Validar_Tabla("NUMCAJA", "CAJA", "NUMEROCAJA", desdeCaja, empCodigo)

            ' Cheques received in cash income with TIPOINGRESO 0 and form 'CHE', filtered by
            ' condicionesIngreso. Grouping by box, expense type, currency and cheque number with
            ' MAX on every column gives one row per cheque number: two cheques with the same
            ' number in the same box, type and currency collapse into one row holding the larger
            ' amount and, each taken separately, the highest drawer and bank text.
            sql = "" &
                  "/*INGRESOS CHEQUES*/ " & vbCrLf &
                  "/*FACTURAS CONTADO COBRADAS EN CAJA CHEQUE*/ " & vbCrLf &
                  "SELECT MAX(4) AS MOVIMIENTO, '' AS OBSERVACION, '0' as NUMESTADO, " & vbCrLf &
                  "MAX(CONVERT(VARCHAR(10), CI.FECINGRESO, 103)) AS FECHA, " &
                  " MAX(CR.LIBRADOR) AS LIBRADOR, " & vbCrLf &
                  "MAX(CAST(CI.FECINGRESO AS DATETIME)) AS FECHAORDEN, " & vbCrLf &
                  "MAX(CAST(CI.FECGRA AS DATETIME)) AS HORAORDEN, " & vbCrLf &
                  "MAX(C.NUMCAJA) AS NUMCAJA, isnull(MAX(RTRIM(C.NUMEROCAJA)),'') AS CAJA, " & vbCrLf &
                  "'' AS TIPO , '2 - CHEQUES EN CARTERA' AS CONCEPTO, " & vbCrLf &
                  "MAX(CI.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, " & vbCrLf &
                  "MAX(CR.IMPORTE) AS IMPORTE, MAX(CR.IMPORTE * CR.COTIZACION1) AS IMPORTEINFORME, " & vbCrLf &
                  "MAX(CR.NUMCHEQUE) AS NUMCHEQUE, MAX(B.DESBANCO) AS DESBANCO " & vbCrLf &
                  "FROM CAJAINGRESOS CI " & vbCrLf &
                  " INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & vbCrLf &
                  " LEFT OUTER JOIN TIPOEGRESO TE ON CI.CODTIPOEGRESO = TE.CODTIPOEGRESO " & vbCrLf &
                  " INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA " & vbCrLf &
                  " INNER JOIN CAJAFORMACOBRO CF ON CI.CODINGRESO = CF.CODINGRESO " & vbCrLf &
                  " INNER JOIN TIPOFORMACOBRO TF  ON CF.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf &
                  " INNER JOIN CAJACHEQUESRECIBIDOS CR ON CR.CODINGRESO = CI.CODINGRESO " & vbCrLf &
                  " INNER JOIN ESTADOCHEQUE EC ON CR.CODESTADO = EC.CODESTADO " & vbCrLf &
                  " INNER JOIN BANCO B ON B.CODBANCO = CR.CODBANCO " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = CI.CODTURNO " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = CI.NUMAPERTURA " & vbCrLf &
                  "WHERE CI.CODEMPRESA = " & empCodigo & " " &
                  condicionesIngreso & " " & vbCrLf &
                  "AND CI.TIPOINGRESO = 0 " & vbCrLf &
                  "AND TF.NUMFORCOBRO = 'CHE' " & vbCrLf &
                  "GROUP BY C.NUMCAJA, CI.CODTIPOEGRESO, CI.CODMONEDA, CR.NUMCHEQUE "

            ser.Abrir(sqlc1)
            cmd1.Connection = sqlc1
            cmd1.CommandText = sql
            dr1 = cmd1.ExecuteReader()


            Do While dr1.Read()

                row = ds.Tables("Detalle").NewRow()

                ' Cheque rows carry Campo3 "6", the drawer in Campo1, the cheque number in Campo2,
                ' the bank in Campo4 and the converted amount in Numero8, not divided by
                ' cotizacion.
                row("Campo1") = dr1("LIBRADOR")
                row("Campo2") = dr1("NUMCHEQUE")
                row("Campo3") = "6"
                row("Campo4") = dr1("DESBANCO")
                row("Numero8") = dr1("IMPORTEINFORME")


                ds.Tables("Detalle").Rows.Add(row)

            Loop
            dr1.Close()

            '-----Agregado para obtener el saldo inicial de la caja  ---------
            codCaja = funcion.Validar_Tabla("NUMCAJA", "CAJA", "NUMEROCAJA", desdeCaja, empCodigo)
            ' Each balance row is one CAJASALDO amount of a payment form and currency, with
            ' IMPORTEINFORME = SALDOCIERRE * COTIZACION1.
            sql = ""
            ' Balances per payment form at the close of this box on @desdeFecha, filtered by
            ' condicionesCierre, which may use CCI, CS, M, TF and TU. The ISNULL subquery yields
            ' @desdeFecha when such a close exists; otherwise it yields '', which converts to the
            ' datetime base date and matches no close, so the section adds nothing.
            sql = "SELECT CS.SALDOCIERRE AS IMPORTE, CS.COTIZACION1, " & vbCrLf &
                  "(CS.SALDOCIERRE * CS.COTIZACION1) AS IMPORTEINFORME, " & vbCrLf &
                  "CS.CODMONEDA AS CODMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & vbCrLf &
                  "RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO, RTRIM(TF.DESFORCOBRO) AS DESFORCOBRO " & vbCrLf &
                  "FROM CAJACIERRE CCI INNER JOIN CAJASALDO CS ON CCI.NUMCIERRE = CS.NUMCIERRE " & vbCrLf &
                  "INNER JOIN MONEDA M ON CS.CODMONEDA = M.CODMONEDA " & vbCrLf &
                  "INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = CS.CODFORCOBRO " & vbCrLf &
                  "INNER JOIN TURNO TU ON TU.CODTURNO = CCI.CODTURNO " & vbCrLf &
                  "WHERE CCI.NUMCAJA = " & codCaja & "  " & vbCrLf &
                  "AND CCI.CODEMPRESA = " & empCodigo & " " & condicionesCierre & " " & vbCrLf &
                  "AND CCI.FECCIERRE = ISNULL((SELECT MAX(FECCIERRE) FROM CAJACIERRE CJ " & vbCrLf &
                  " WHERE CJ.FECCIERRE =  CAST(@desdeFecha AS DATETIME) AND CJ.NUMCAJA = " & codCaja & "),'') "

            ' No Abrir and no Connection assignment here: the query runs on sqlc1 still open from
            ' the cheque section and on the Connection cmd1 already has, so this section must keep
            ' coming after one that opened it.
            cmd1.CommandText = sql
            dr1 = cmd1.ExecuteReader()
            Do While dr1.Read()

                row = ds.Tables("Detalle").NewRow()
                total = IIf(IsDBNull(dr1("importeinforme")), 0, dr1("importeinforme"))
                obs = ""
                numMoneda = 0
                cajaanterior = desdeCaja
                concepto = ""
                marca = ""
                sucursal = ""
                fechaInforme = desdeFecha
                cotizOriginal = ""

                ' Balance rows carry Campo3 "7", the payment form in Campo1 and the converted
                ' amount in Numero9. The amount is also placed in one of Numero12 to Numero15 by
                ' exact match on the trimmed description (EFECTIVO, TARJETA, VALE DE FLOTA,
                ' CONSUMO INTERNO), with 0 in the other three; any other form fills only Numero9.
                row("Campo1") = dr1("DESFORCOBRO")
                row("Campo3") = "7"
                row("Numero9") = Math.Round(dr1("IMPORTEINFORME") / cotizacion, canDecimales)
                If dr1("DESFORCOBRO") = "EFECTIVO" Then
                    row("Numero12") = Math.Round(dr1("IMPORTEINFORME") / cotizacion, canDecimales)
                    row("Numero13") = 0
                    row("Numero14") = 0
                    row("Numero15") = 0
                End If

                If dr1("DESFORCOBRO") = "TARJETA" Then
                    row("Numero12") = 0
                    row("Numero13") = Math.Round(dr1("IMPORTEINFORME") / cotizacion, canDecimales)
                    row("Numero14") = 0
                    row("Numero15") = 0
                End If

                If dr1("DESFORCOBRO") = "VALE DE FLOTA" Then
                    row("Numero12") = 0
                    row("Numero13") = 0
                    row("Numero14") = Math.Round(dr1("IMPORTEINFORME") / cotizacion, canDecimales)
                    row("Numero15") = 0
                End If

                If dr1("DESFORCOBRO") = "CONSUMO INTERNO" Then
                    row("Numero12") = 0
                    row("Numero13") = 0
                    row("Numero14") = 0
                    row("Numero15") = Math.Round(dr1("IMPORTEINFORME") / cotizacion, canDecimales)
                End If

                ds.Tables("Detalle").Rows.Add(row)
            Loop
            ' The connection is closed here, so the next section's Abrir opens it again; cmd1
            ' keeps its parameters and timeout.
            sqlc1.Close()
            dr1.Close()

            sql = ""
            ' A UNION ALL of one-row aggregates tagged in TIPO: 1 credit sales, 2 cash invoices
            ' paid by card ('TAR'), 9 internal consumption ('CI'), 3 cash ('EFE'), 4 expenses
            ' whose purchase comprobante has OTROS = 1 or that have no purchase, 5 third-party
            ' vouchers ('VF'), 6 returns, and 7 discounts, one row per expedition and one per sale
            ' with IMPORTEDESCONTADO above 0. TC.OTROS is the flag TipoComprobante stores as 1
            ' when it arrives as -1. Each branch's limits come only from its condiciones* string.
            sql = "/*FACTURAS CREDITO*/ " & vbCrLf & vbCrLf &
                  " SELECT MAX(1) AS TIPO, ISNULL((SUM(ROUND(VD.IMPORTELINEA,0))), 0) AS IMPORTE, ISNULL((SUM(ROUND(VD.IMPORTELINEA*V.COTIZACION1,0))), 0) AS IMPORTEINFORME " & vbCrLf &
                  " FROM VENTAS V " & vbCrLf &
                  " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf &
                  " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
                  " INNER JOIN FAMILIA F ON PR.CODFAMILIA = F.CODFAMILIA " & vbCrLf &
                  " /*AND F.NUMFAMILIA = '001' */" & vbCrLf &
                  " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
                  " INNER JOIN VENDEDOR VE ON VE.CODVENDEDOR = V.CODVENDEDOR " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
                  " WHERE V.ESTADO = 0 AND V.MODALIDADPAGO = 1 " & vbCrLf &
                  " " & condicionesVenta & " " & vbCrLf & vbCrLf &
                  " UNION ALL " & vbCrLf &
                  "/*FACTURAS CONTADO COBRADAS EN CAJA TARJETA*/ " & vbCrLf &
                  " SELECT MAX(2) AS TIPO, ISNULL((SUM(ROUND(VD.IMPORTELINEA,0))), 0) AS IMPORTE, ISNULL((SUM(ROUND(VD.IMPORTELINEA*V.COTIZACION1,0))), 0) AS IMPORTEINFORME " & vbCrLf &
                  " FROM CAJAINGRESOS CI " & vbCrLf &
                  " INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & vbCrLf &
                  " INNER JOIN CAJAFORMACOBRO CF ON CI.CODINGRESO = CF.CODINGRESO " & vbCrLf &
                  " INNER JOIN TIPOFORMACOBRO TF  ON CF.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = CI.CODTURNO " & vbCrLf &
                  " INNER JOIN CAJAFACTURASCOBRADAS CFC ON CFC.CODINGRESO = CI.CODINGRESO " & vbCrLf &
                  " INNER JOIN VENTAS V ON V.CODVENTA = CFC.CODVENTA " & vbCrLf &
                  " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf &
                  " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
                  " INNER JOIN FAMILIA F ON PR.CODFAMILIA = F.CODFAMILIA " & vbCrLf &
                  " /*AND F.NUMFAMILIA = '001' */" & vbCrLf &
                  " INNER JOIN VENDEDOR VE ON VE.CODVENDEDOR = V.CODVENDEDOR " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
                  " WHERE CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & vbCrLf &
                  " AND CI.TIPOINGRESO = 0 " & vbCrLf &
                  " AND TF.NUMFORCOBRO = 'TAR' AND V.ESTADO = 0 " & vbCrLf & vbCrLf &
                  " UNION ALL " & vbCrLf &
                  "/*FACTURAS CONTADO COBRADAS EN CONSUMO INTERNO*/ " & vbCrLf &
                  " SELECT MAX(9) AS TIPO, ISNULL((SUM(ROUND(VD.IMPORTELINEA,0))), 0) AS IMPORTE, ISNULL((SUM(ROUND(VD.IMPORTELINEA*V.COTIZACION1,0))), 0) AS IMPORTEINFORME " & vbCrLf &
                  " FROM CAJAINGRESOS CI " & vbCrLf &
                  " INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & vbCrLf &
                  " INNER JOIN CAJAFORMACOBRO CF ON CI.CODINGRESO = CF.CODINGRESO " & vbCrLf &
                  " INNER JOIN TIPOFORMACOBRO TF  ON CF.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = CI.CODTURNO " & vbCrLf &
                  " INNER JOIN CAJAFACTURASCOBRADAS CFC ON CFC.CODINGRESO = CI.CODINGRESO " & vbCrLf &
                  " INNER JOIN VENTAS V ON V.CODVENTA = CFC.CODVENTA " & vbCrLf &
                  " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf &
                  " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
                  " INNER JOIN FAMILIA F ON PR.CODFAMILIA = F.CODFAMILIA " & vbCrLf &
                  " /*AND F.NUMFAMILIA = '001' */" & vbCrLf &
                  " INNER JOIN VENDEDOR VE ON VE.CODVENDEDOR = V.CODVENDEDOR " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
                  " WHERE CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & vbCrLf &
                  " AND CI.TIPOINGRESO = 0 " & vbCrLf &
                  " AND TF.NUMFORCOBRO = 'CI' AND V.ESTADO = 0 " & vbCrLf &
                  " UNION ALL " & vbCrLf &
                  "/*FACTURAS CONTADO COBRADAS EN CAJA EFECTIVO*/ " & vbCrLf &
                  " SELECT MAX(3) AS TIPO, ISNULL((SUM(ROUND(VD.IMPORTELINEA,0))), 0) AS IMPORTE, ISNULL((SUM(ROUND(VD.IMPORTELINEA*V.COTIZACION1,0))), 0) AS IMPORTEINFORME " & vbCrLf &
                  " FROM CAJAINGRESOS CI " & vbCrLf &
                  " INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & vbCrLf &
                  " INNER JOIN CAJAFORMACOBRO CF ON CI.CODINGRESO = CF.CODINGRESO " & vbCrLf &
                  " INNER JOIN TIPOFORMACOBRO TF  ON CF.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = CI.CODTURNO " & vbCrLf &
                  " INNER JOIN CAJAFACTURASCOBRADAS CFC ON CFC.CODINGRESO = CI.CODINGRESO " & vbCrLf &
                  " INNER JOIN VENTAS V ON V.CODVENTA = CFC.CODVENTA " & vbCrLf &
                  " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf &
                  " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
                  " INNER JOIN FAMILIA F ON PR.CODFAMILIA = F.CODFAMILIA " & vbCrLf &
                  " /*AND F.NUMFAMILIA = '001'*/ " & vbCrLf &
                  " INNER JOIN VENDEDOR VE ON VE.CODVENDEDOR = V.CODVENDEDOR " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
                  " WHERE CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & vbCrLf &
                  " AND CI.TIPOINGRESO = 0 " & vbCrLf &
                  " AND TF.NUMFORCOBRO = 'EFE'   AND V.ESTADO = 0 " & vbCrLf & vbCrLf &
                  " UNION ALL " & vbCrLf &
                  "/*GASTOS REALIZADOS (TIPO COMPROBANTE MARCADO COMO OTROS (NEGRO))*/ " & vbCrLf &
                  " SELECT MAX(4) AS TIPO, SUM(CE.IMPORTE) AS IMPORTE, SUM(CE.IMPORTE * CE.COTIZACION1) AS IMPORTEINFORME " & vbCrLf &
                  " FROM CAJA C " & vbCrLf &
                  " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf &
                  " INNER JOIN CAJAEGRESOS CE ON  C.NUMCAJA = CE.NUMCAJA " & vbCrLf &
                  " INNER JOIN TIPOEGRESO TE ON  CE.CODTIPOEGRESO = TE.CODTIPOEGRESO " & vbCrLf &
                  " INNER JOIN MONEDA M ON CE.CODMONEDA = M.CODMONEDA " & vbCrLf &
                  " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR" & vbCrLf &
                  " INNER JOIN TIPOFORMACOBRO F ON CE.CODFORCOBRO = F.CODFORCOBRO " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = CE.CODTURNO " & vbCrLf &
                  " LEFT OUTER JOIN COMPRAS CO ON CO.CODCOMPRA = CE.CODCOMPRA " & vbCrLf &
                  " LEFT OUTER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = CO.CODCOMPROBANTE " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = CE.NUMAPERTURA " & vbCrLf &
                  "WHERE CE.CODEMPRESA = " & empCodigo & " AND CODCREDITO IS NULL AND (TC.OTROS = 1 or CE.CODCOMPRA is null) " & vbCrLf &
                  condicionesEgreso & " " & vbCrLf & vbCrLf &
                  " /*UNION ALL " & vbCrLf &
                  " SELECT MAX(5) AS TIPO, ISNULL((SUM(ROUND(VD.IMPORTELINEA,0))), 0) AS IMPORTE, ISNULL((SUM(ROUND(VD.IMPORTELINEA*V.COTIZACION1,0))), 0) AS IMPORTEINFORME " & vbCrLf &
                  " FROM EXPEDICION V " & vbCrLf &
                  " INNER JOIN EXPEDICIONDETALLE VD ON VD.CODEXPEDICION = V.CODEXPEDICION " & vbCrLf &
                  " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
                  " INNER JOIN FAMILIA F ON PR.CODFAMILIA = F.CODFAMILIA " & vbCrLf &
                  " /*AND F.NUMFAMILIA = '001'*/ " & vbCrLf &
                  " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
                  " WHERE V.MODALIDADPAGO = 1 " & vbCrLf &
                  " " & condicionesExpedicion & " */ " & vbCrLf &
                  " UNION ALL " & vbCrLf &
                  "/*FACTURAS CONTADO COBRADAS EN VALES DE TERCEROS */ " & vbCrLf &
                  " SELECT MAX(5) AS TIPO, ISNULL((SUM(ROUND(VD.IMPORTELINEA,0))), 0) AS IMPORTE, ISNULL((SUM(ROUND(VD.IMPORTELINEA*V.COTIZACION1,0))), 0) AS IMPORTEINFORME " & vbCrLf &
                  " FROM CAJAINGRESOS CI " & vbCrLf &
                  " INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & vbCrLf &
                  " INNER JOIN CAJAFORMACOBRO CF ON CI.CODINGRESO = CF.CODINGRESO " & vbCrLf &
                  " INNER JOIN TIPOFORMACOBRO TF  ON CF.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = CI.CODTURNO " & vbCrLf &
                  " INNER JOIN CAJAFACTURASCOBRADAS CFC ON CFC.CODINGRESO = CI.CODINGRESO " & vbCrLf &
                  " INNER JOIN VENTAS V ON V.CODVENTA = CFC.CODVENTA " & vbCrLf &
                  " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf &
                  " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
                  " INNER JOIN FAMILIA F ON PR.CODFAMILIA = F.CODFAMILIA " & vbCrLf &
                  " /*AND F.NUMFAMILIA = '001' */" & vbCrLf &
                  " INNER JOIN VENDEDOR VE ON VE.CODVENDEDOR = V.CODVENDEDOR " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
                  " WHERE CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & vbCrLf &
                  " AND CI.TIPOINGRESO = 0 " & vbCrLf &
                  " AND TF.NUMFORCOBRO = 'VF' AND V.ESTADO = 0 " & vbCrLf & vbCrLf &
                  " UNION ALL " & vbCrLf &
                  " SELECT MAX(6) AS TIPO, ISNULL((SUM(ROUND(VD.IMPORTELINEA,0))), 0) AS IMPORTE, ISNULL((SUM(ROUND(VD.IMPORTELINEA*V.COTIZACION1,0))), 0) AS IMPORTEINFORME " & vbCrLf &
                  " FROM DEVOLUCION V " & vbCrLf &
                  " INNER JOIN DEVOLUCIONDETALLE VD ON VD.CODDEVOLUCION = V.CODDEVOLUCION " & vbCrLf &
                  " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
                  " INNER JOIN FAMILIA F ON PR.CODFAMILIA = F.CODFAMILIA " & vbCrLf &
                  " /*AND F.NUMFAMILIA = '001'*/ " & vbCrLf &
                  " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
                  " LEFT OUTER JOIN VENTAS VE ON VE.CODVENTA = V.CODVENTA " & vbCrLf &
                  " WHERE v.coddevolucion>0 AND V.ESTADO = 0 /*AND VE.MODALIDADPAGO = 0 */" & vbCrLf &
                  " " & condicionesDevolucion & "" & vbCrLf &
                  "" & vbCrLf &
                  "/* UNION ALL " & vbCrLf &
                  " SELECT MAX(1) AS TIPO, ISNULL((SUM(ROUND(VD.IMPORTELINEA * -1 ,0))), 0) AS IMPORTE, ISNULL((SUM(ROUND(VD.IMPORTELINEA * -1 *V.COTIZACION1,0))), 0) AS IMPORTEINFORME " & vbCrLf &
                  " FROM DEVOLUCION V " & vbCrLf &
                  " INNER JOIN DEVOLUCIONDETALLE VD ON VD.CODDEVOLUCION = V.CODDEVOLUCION " & vbCrLf &
                  " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
                  " INNER JOIN FAMILIA F ON PR.CODFAMILIA = F.CODFAMILIA " & vbCrLf &
                  " /*AND F.NUMFAMILIA = '001'*/ " & vbCrLf &
                  " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
                  " LEFT OUTER JOIN VENTAS VE ON VE.CODVENTA = V.CODVENTA " & vbCrLf &
                  " WHERE v.coddevolucion>0 AND V.ESTADO = 0 AND VE.MODALIDADPAGO = 1 " & vbCrLf &
                  " " & condicionesDevolucion & "   */ " & vbCrLf &
                  "" & vbCrLf &
                  " UNION ALL " & vbCrLf &
                  " SELECT MAX(7) AS TIPO, ISNULL(MAX(V.IMPORTEDESCONTADO),0) AS IMPORTE,  ISNULL(MAX(V.IMPORTEDESCONTADO*V.COTIZACION1),0) AS IMPORTEINFORME " & vbCrLf &
                  " FROM EXPEDICION V " & vbCrLf &
                  " INNER JOIN EXPEDICIONDETALLE VD ON VD.CODEXPEDICION = V.CODEXPEDICION " & vbCrLf &
                  " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
                  " INNER JOIN FAMILIA F ON PR.CODFAMILIA = F.CODFAMILIA " & vbCrLf &
                  " /*AND F.NUMFAMILIA = '001' */" & vbCrLf &
                  " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
                  " WHERE /*V.MODALIDADPAGO*/ 1 = 1 " & vbCrLf &
                  " " & condicionesExpedicion & " GROUP BY VD.CODEXPEDICION " & vbCrLf &
                  "" & vbCrLf &
                  " UNION ALL " & vbCrLf &
                  " SELECT MAX(7) AS TIPO, ISNULL(MAX(V.IMPORTEDESCONTADO),0) AS IMPORTE,  ISNULL(MAX(V.IMPORTEDESCONTADO*V.COTIZACION1),0) AS IMPORTEINFORME " & vbCrLf &
                  " FROM VENTAS V " & vbCrLf &
                  " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf &
                  " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
                  " INNER JOIN FAMILIA F ON PR.CODFAMILIA = F.CODFAMILIA " & vbCrLf &
                  " /*AND F.NUMFAMILIA = '001'*/ " & vbCrLf &
                  " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
                  " WHERE /*V.MODALIDADPAGO*/ V.ESTADO = 0 AND V.IMPORTEDESCONTADO > 0 " & vbCrLf &
                  " " & condicionesVenta & " GROUP BY VD.CODVENTA " & vbCrLf &
                  "" & vbCrLf &
                  " /* UNION ALL " & vbCrLf &
                  " SELECT MAX(7) AS TIPO, ISNULL(MAX(V.IMPORTEDESCONTADO * -1),0) AS IMPORTE,  ISNULL(MAX(V.IMPORTEDESCONTADO*V.COTIZACION1),0) AS IMPORTEINFORME " & vbCrLf &
                  " FROM VENTAS V " & vbCrLf &
                  " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf &
                  " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf &
                  " INNER JOIN FAMILIA F ON PR.CODFAMILIA = F.CODFAMILIA " & vbCrLf &
                  " /*AND F.NUMFAMILIA = '001'*/ " & vbCrLf &
                  " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf &
                  " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf &
                  " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf &
                  " WHERE /*V.MODALIDADPAGO*/ V.ESTADO = 0  AND V.IMPORTEDESCONTADO > 0 AND V.CODVENTA IN (SELECT CODVENTA FROM DEVOLUCION D WHERE D.ESTADO=0 AND D.FECHADEVOLUCION BETWEEN @desdeFecha AND @hastaFecha ) " & vbCrLf &
                  " " & condicionesVenta & " GROUP BY VD.CODVENTA  */ "

            ' The connection closed at the end of the balance section is opened again here by
            ' Abrir.
            ser.Abrir(sqlc1)
            cmd1.Connection = sqlc1
            cmd1.CommandText = sql
            dr1 = cmd1.ExecuteReader()


            While (dr1.Read())
                ' An aggregate query without GROUP BY returns one row even when nothing matches,
                ' and then MAX(n) AS TIPO is NULL, as is the unwrapped SUM of the expense branch;
                ' those empty rows are skipped here.
                If Not IsDBNull(dr1("IMPORTEINFORME")) And Not IsDBNull(dr1("TIPO")) Then
                    row = ds.Tables("Detalle").NewRow()
                    ' Each TIPO fills one total column and sets the rest of the group to 0: 1
                    ' Numero11, 2 Numero12, 3 Numero13, 4 Numero14, 5 Numero15, 6 Numero16, 7
                    ' Numero17, 9 Numero23. Example: a cash total of 250,000 with cotizacion "1"
                    ' and 0 decimals lands in Numero13 as 250000. These rows get no Campo3 value.
                    If dr1("TIPO") = 1 Then
                        row("Numero11") = Math.Round(dr1("IMPORTEINFORME") / cotizacion, canDecimales)
                        row("Numero12") = 0
                        row("Numero13") = 0
                        row("Numero14") = 0
                        row("Numero15") = 0
                        row("Numero16") = 0
                        row("Numero17") = 0
                        row("Numero23") = 0
                    End If
                    If dr1("TIPO") = 2 Then
                        row("Numero11") = 0
                        row("Numero12") = Math.Round(dr1("IMPORTEINFORME") / cotizacion, canDecimales)
                        row("Numero13") = 0
                        row("Numero14") = 0
                        row("Numero15") = 0
                        row("Numero16") = 0
                        row("Numero17") = 0
                        row("Numero23") = 0
                    End If
                    If dr1("TIPO") = 3 Then
                        row("Numero11") = 0
                        row("Numero12") = 0
                        row("Numero13") = Math.Round(dr1("IMPORTEINFORME") / cotizacion, canDecimales)
                        row("Numero14") = 0
                        row("Numero15") = 0
                        row("Numero16") = 0
                        row("Numero17") = 0
                        row("Numero23") = 0
                    End If
                    If dr1("TIPO") = 4 Then
                        row("Numero11") = 0
                        row("Numero12") = 0
                        row("Numero13") = 0
                        row("Numero14") = Math.Round(dr1("IMPORTEINFORME") / cotizacion, canDecimales)
                        row("Numero15") = 0
                        row("Numero16") = 0
                        row("Numero17") = 0
                        row("Numero23") = 0
                    End If
                    If dr1("TIPO") = 5 Then
                        row("Numero11") = 0
                        row("Numero12") = 0
                        row("Numero13") = 0
                        row("Numero14") = 0
                        row("Numero15") = Math.Round(dr1("IMPORTEINFORME") / cotizacion, canDecimales)
                        row("Numero16") = 0
                        row("Numero17") = 0
                        row("Numero23") = 0
                    End If
                    If dr1("TIPO") = 6 Then
                        row("Numero11") = 0
                        row("Numero12") = 0
                        row("Numero13") = 0
                        row("Numero14") = 0
                        row("Numero15") = 0
                        row("Numero16") = Math.Round(dr1("IMPORTEINFORME") / cotizacion, canDecimales)
                        row("Numero17") = 0
                        row("Numero23") = 0
                    End If
                    ' TIPO 7 arrives as many rows, one per discounted expedition or sale, each
                    ' added as its own Detalle row.
                    If dr1("TIPO") = 7 Then
                        row("Numero11") = 0
                        row("Numero12") = 0
                        row("Numero13") = 0
                        row("Numero14") = 0
                        row("Numero15") = 0
                        row("Numero16") = 0

                        row("Numero17") = Math.Round(dr1("IMPORTEINFORME") / cotizacion, canDecimales)
                        row("Numero23") = 0
                    End If
                    If dr1("TIPO") = 9 Then
                        row("Numero11") = 0
                        row("Numero12") = 0
                        row("Numero13") = 0
                        row("Numero14") = 0
                        row("Numero15") = 0
                        row("Numero16") = 0
                        row("Numero17") = 0

                        row("Numero23") = Math.Round(dr1("IMPORTEINFORME") / cotizacion, canDecimales)
                    End If
                    ds.Tables("Detalle").Rows.Add(row)
                End If
            End While

            dr1.Close()

            ' The single Cabecera row carries the arguments as given (company, dates, boxes,
            ' currency, cotizacion, opening number, turns) plus the totals gathered above.
            row = ds.Tables("Cabecera").NewRow()
            row("Campo1") = empDescripcion
            row("Campo2") = desdeFecha
            row("Campo3") = hastaFecha
            row("Campo4") = desdeCaja
            row("Campo5") = hastaCaja
            row("Campo6") = moneda
            row("Numero2") = cotizacion
            ' Numero5 is the summed meter differences, Numero6 the cash sale total of the family
            ' '001' stock products.
            row("Numero5") = totImporteDifgasoleo
            row("Numero6") = totalImporteContado
            row("Campo7") = numapertura
            ' Numero17 is that cash total plus the cash sale discounts: 1,000,000 + 15,000 gives
            ' 1,015,000. Numero1 is the total of the "8" products.
            row("Numero17") = contadoVenta + totalImporteRemises
            row("Campo8") = desdeTurno
            row("Campo9") = hastaTurno
            row("Numero1") = totalImporteGasoleo
            ' EmiteResumen is a String turned into a Boolean by late binding: "True", "False" or a
            ' number convert, and any other text throws InvalidCastException into the Catch, so no
            ' Cabecera row is added.
            If EmiteResumen Then
                row("Campo11") = "1"
            Else
                row("Campo11") = "0"
            End If

            ds.Tables("Cabecera").Rows.Add(row)

        Catch ex As Exception
            ' On any error the message is shown and ds is still returned, holding whatever Detalle
            ' rows were added before the failure and no Cabecera row.
            MsgBox(ex.ToString)
        Finally
            ' Clearing the parameters lets the next call add the same six names again to an empty
            ' collection. Cerrar does nothing for a connection that is Nothing or already closed,
            ' so both can be closed whatever sections ran.
            cmd1.Parameters.Clear()
            ser.Cerrar(sqlc)
            ser.Cerrar(sqlc1)
        End Try

        ' The same ds instance is returned on every call.
        Return ds

    End Function

End Class
