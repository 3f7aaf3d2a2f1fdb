Imports System.Data
Imports System.Data.SqlClient
Imports BD
Imports System.Data.OleDb
Imports Funcion
Imports TxtMoneda

Partial Public Class Informes


#Region "Arqueo de caja"

    Public Function infArqueoCajaShop(ByVal desdeCaja As String, ByVal hastaCaja As String, _
                                        ByVal desdeFecha As String, ByVal hastaFecha As String, _
                                        ByVal codMoneda As Long, _
                                        ByVal moneda As String, _
                                        ByVal cotizacion As String, _
                                        ByVal canDecimales As Integer, _
                                        ByVal tipo As Integer, _
                                        ByVal condiciones As String, _
                                        ByVal desdeTurno As String, _
                                        ByVal hastaTurno As String, _
                                        ByVal NumApertura As String) As DataSet

        ds.Clear()
        Try
            ds.ReadXml(direccion)
            Dim ddCaja As String
            ddCaja = funcion.Validar_Tabla("NUMCAJA", "CAJA", "NUMEROCAJA", desdeCaja, empCodigo)
            ' The CTE keeps only sales with ESTADO = 0 and joins TURNO and CAJA, so the caller's
            ' condiciones fragment can filter on caja and turno columns as well as on FECHAVENTA.
            ' The same fragment is reused in later subqueries, with Replace swapping FECHAVENTA
            ' for that table's own date column (FECHADEVOLUCION, FECHAMOVIMIENTO, FECINGRESO).
            sql = ""
            ' Each total is a scalar subquery wrapped in ISNULL(...,0), so a total with no
            ' matching rows comes back as 0 rather than NULL. For sales, ISNULL sits around the
            ' whole sum of a row, so a row with any NULL part adds 0. For example, exenta 100,
            ' gravada 200, IVA 20 and descuento 10 add 310. The card total sums payment-form
            ' amounts with NUMFORCOBRO 'TAR' tied to the filtered sales. TOTAL_INGRESO is cash
            ' (CODFORCOBRO 1) minus VUELTO. CIERRE is filtered only by @NumApertura, not by
            ' condiciones.
            sql = "WITH ARQUEO_VENTAS AS" & vbCrLf & _
                    "(SELECT CODVENTA, TOTALEXENTA, TOTALGRAVADA, TOTALIVA, TOTALDESCUENTO, MODALIDADPAGO, ESTADO, FECHAVENTA, NUMAPERTURA " & vbCrLf & _
                    " FROM VENTAS V" & vbCrLf & _
                    " INNER JOIN TURNO T ON T.CODTURNO = V.CODTURNO" & vbCrLf & _
                    " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf & _
                    " WHERE ESTADO = 0 " & condiciones & vbCrLf & _
                    " )" & vbCrLf & _
                    " SELECT " & vbCrLf & _
                    " ISNULL((SELECT SUM(ISNULL(TOTALEXENTA + TOTALGRAVADA + TOTALIVA - TOTALDESCUENTO,0)) " & vbCrLf & _
                    "        FROM ARQUEO_VENTAS WHERE MODALIDADPAGO = 0" & vbCrLf & _
                    "        ),0) AS TOTAL_VENTAS_CONTADO," & vbCrLf & _
                    " ISNULL((SELECT SUM(ISNULL(TOTALEXENTA + TOTALGRAVADA + TOTALIVA - TOTALDESCUENTO,0)) " & vbCrLf & _
                    "        FROM ARQUEO_VENTAS WHERE MODALIDADPAGO = 1" & vbCrLf & _
                    "        ),0) AS TOTAL_VENTAS_CREDITO," & vbCrLf & _
                    " ISNULL((SELECT SUM(ISNULL(TOTALDESCUENTO,0)) " & vbCrLf & _
                    "        FROM ARQUEO_VENTAS" & vbCrLf & _
                    "        ),0) AS TOTAL_DESCUENTOS_CONCEDIDOS, " & vbCrLf & _
                    " ISNULL((SELECT SUM(ISNULL(IMPORTE ,0)) FROM ARQUEO_VENTAS V " & vbCrLf & _
                    "        INNER JOIN CAJAFACTURASCOBRADAS CFC ON CFC.CODVENTA = V.CODVENTA " & vbCrLf & _
                    "        INNER JOIN CAJAFORMACOBRO CFOC ON CFOC.CODINGRESO = CFC.CODINGRESO" & vbCrLf & _
                    "        INNER JOIN TIPOFORMACOBRO TFC ON TFC.CODFORCOBRO = CFOC.CODFORCOBRO" & vbCrLf & _
                    "        WHERE  NUMFORCOBRO = 'TAR'" & vbCrLf & _
                    "        ),0) AS TOTAL_VENTAS_TARJETA," & vbCrLf & _
                    " ISNULL((SELECT SUM(ISNULL(TOTALDEVOLUCION,0))" & vbCrLf & _
                    "        FROM DEVOLUCION DV" & vbCrLf & _
                    "        INNER JOIN CAJA C ON C.NUMCAJA = DV.NUMCAJA" & vbCrLf & _
                    "        INNER JOIN TURNO T ON T.CODTURNO = DV.CODTURNO" & vbCrLf & _
                    "        WHERE ESTADO = 0  " & Replace(condiciones, "FECHAVENTA", "FECHADEVOLUCION") & " " & vbCrLf & _
                    "        ),0) AS TOTAL_DEVOLUCION_VENTAS, " & vbCrLf & _
                    " ISNULL((SELECT SUM(ISNULL(IMPORTE,0)) " & vbCrLf & _
                    "        FROM CAJAEGRESOS CE" & vbCrLf & _
                    "        INNER JOIN CAJA C ON C.NUMCAJA = CE.NUMCAJA" & vbCrLf & _
                    "        INNER JOIN TURNO T ON T.CODTURNO = CE.CODTURNO" & vbCrLf & _
                    "        WHERE 1 = 1  " & Replace(condiciones, "FECHAVENTA", "FECHAMOVIMIENTO") & " " & vbCrLf & _
                    "        ),0) AS TOTAL_GASTOS_EGRESOS," & vbCrLf & _
                    " ISNULL((SELECT SUM(CFC.IMPORTE - VUELTO)  FROM CAJAINGRESOS CI" & vbCrLf & _
                    "        INNER JOIN CAJAFORMACOBRO CFC ON CFC.CODINGRESO = CI.CODINGRESO AND CFC.CODFORCOBRO = 1 " & vbCrLf & _
                    "        INNER JOIN CAJA C ON C.NUMCAJA = CI.NUMCAJA" & vbCrLf & _
                    "        INNER JOIN TURNO T ON T.CODTURNO = CI.CODTURNO" & vbCrLf & _
                    "        WHERE 1= 1  " & Replace(condiciones, "FECHAVENTA", "FECINGRESO") & vbCrLf & _
                    "        ),0) AS TOTAL_INGRESO, " & vbCrLf & _
                    " ISNULL((SELECT SUM(SALDOCIERRE-SALDOINICIAL)  FROM CAJASALDO CS " & vbCrLf & _
                    "        INNER JOIN CAJACIERRE CC ON CC.NUMCIERRE =CS.NUMCIERRE " & vbCrLf & _
                    "        INNER JOIN CAJA C ON C.NUMCAJA = CC.NUMCAJA" & vbCrLf & _
                    "        INNER JOIN TURNO T ON T.CODTURNO = CC.CODTURNO" & vbCrLf & _
                    "        WHERE NUMAPERTURA = @NumApertura " & vbCrLf & _
                    "        ), 0) AS CIERRE"

            ser.Abrir(sqlc1)
            cmd1.Connection = sqlc1
            cmd1.CommandText = sql
            ' CommandTimeout is in seconds, so 3000000 allows about 34.7 days before the query is
            ' cancelled.
            cmd1.CommandTimeout = 3000000
            ' cmd1 is reused across calls, so earlier parameters are removed first. Otherwise a
            ' second @NumApertura would be added and the command would fail.
            cmd1.Parameters.Clear()
            ' A Nothing NumApertura is sent as an empty string, so the parameter always carries a
            ' value.
            cmd1.Parameters.AddWithValue("@NumApertura", If(NumApertura, ""))

            ' Without a GROUP BY, the SELECT of scalar subqueries returns exactly one row, so the
            ' loop adds a single Detalle row. Note that NUMERO6 takes the income total and NUMERO7
            ' the expense total, the reverse of their order in the SELECT.
            dr1 = cmd1.ExecuteReader
            Do While dr1.Read
                row = ds.Tables("Detalle").NewRow
                row("NUMERO1") = dr1("TOTAL_VENTAS_CONTADO")
                row("NUMERO2") = dr1("TOTAL_VENTAS_CREDITO")
                row("NUMERO3") = dr1("TOTAL_DESCUENTOS_CONCEDIDOS")
                row("NUMERO4") = dr1("TOTAL_VENTAS_TARJETA")
                row("NUMERO5") = dr1("TOTAL_DEVOLUCION_VENTAS")
                row("NUMERO6") = dr1("TOTAL_INGRESO")
                row("NUMERO7") = dr1("TOTAL_GASTOS_EGRESOS")
                row("NUMERO8") = dr1("CIERRE")
                ds.Tables("Detalle").Rows.Add(row)
            Loop
            dr1.Close()

            ' The header row echoes the filter values for the report layout. cotizacion arrives as
            ' a string and is assigned to Numero2, so it depends on the column accepting that
            ' conversion.
            row = ds.Tables("Cabecera").NewRow
            row("Campo1") = empDescripcion
            row("Campo2") = desdeFecha
            row("Campo3") = hastaFecha
            row("Campo4") = desdeCaja
            row("Campo5") = hastaCaja
            row("Campo6") = moneda
            row("Campo7") = NumApertura
            row("Campo8") = desdeTurno
            row("Campo9") = hastaTurno
            row("Numero2") = cotizacion
            ds.Tables("Cabecera").Rows.Add(row)
        Catch ex As Exception
            ' An exception is only shown in a message box. The function still returns ds with
            ' whatever rows were added before the failure.
            MsgBox(ex.ToString)
        Finally
            ' Both connections are closed whether or not the query succeeded.
            ser.Cerrar(sqlc)
            ser.Cerrar(sqlc1)
        End Try
        Return ds
    End Function

#End Region
    
#Region "Listado de comprobante anulados"

    ''' <summary>
    ''' Lists cancelled receipts and credit notes for one company, reading the report layout from
    ''' Direccion into a new DataSet on every call. Each amount is shown in the report currency, and
    ''' the filter values go into a single header row. condiciones is appended verbatim after the
    ''' company filter, so it must start with AND.
    ''' </summary>
    Public Function infListadoComprobanteAnulado(ByVal Direccion As String, _
            ByVal EmpCodigo As Long, _
            ByVal EmpDescripcion As String, _
            ByVal codmoneda_informe As Long, _
            ByVal moneda_informe As String, _
            ByVal moneda_descripcion As String, _
            ByVal cotizacion As Decimal, _
            ByVal fecha_desde As String, _
            ByVal fecha_hasta As String, _
            ByVal desdeCobrador As String, _
            ByVal hastaCobrador As String, _
            ByVal canDecimales As Integer, _
            ByVal condiciones As String) As DataSet

        ' A local DataSet keeps this report separate from the class-level ds used by the cash
        ' count.
        Dim ds1 As New DataSet
        ds1.ReadXml(Direccion)

        ser = New ABD
        ser.Abrir(sqlc)
        Try
            sql = ""
            ' Style 103 formats the date as dd/mm/yyyy text for display. Sorting uses the raw
            ' FECHACOMPROBANTE aliased as FECHAORDEN, because sorting the text would order by day
            ' first. The inner joins drop any cancelled document whose client, currency, collector
            ' or document type has no matching row.
            sql = " SELECT CA.TIPO AS TIPO, CONVERT(VARCHAR(10), CA.FECHACOMPROBANTE, 103) AS FECHA, " & vbCrLf & _
                    " CA.FECHACOMPROBANTE AS FECHAORDEN, " & vbCrLf & _
                    " RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, " & vbCrLf & _
                    " CA.NUMCOMPROBANTE AS NUMNOTACREDITO, " & vbCrLf & _
                    " RTRIM(C.NUMCOBRADOR) AS NUMCOBRADOR, RTRIM(C.DESCOBRADOR) AS DESCOBRADOR, " & vbCrLf & _
                    " RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE) AS CLIENTE, " & vbCrLf & _
                    " M.CODMONEDA, RTRIM(M.NUMMONEDA) AS MONEDA, CA.IMPORTE, CA.COTIZACION1 " & vbCrLf & _
                    " FROM COMPROBANTEANULADO CA INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = CA.CODCOMPROBANTE " & vbCrLf & _
                    " INNER JOIN CLIENTES CL ON CL.CODCLIENTE = CA.CODCLIENTE " & vbCrLf & _
                    " INNER JOIN MONEDA M ON M.CODMONEDA = CA.CODMONEDA " & vbCrLf & _
                    " INNER JOIN COBRADOR C ON C.CODCOBRADOR = CA.CODCOBRADOR " & vbCrLf & _
                    " WHERE CA.CODEMPRESA = " & EmpCodigo & " " & condiciones & vbCrLf & _
                    " ORDER BY TIPO, FECHAORDEN, NUMTIPOCOMPRO, DESCOMPROBANTE "

            cmd = New SqlCommand(sql, sqlc)
            dr = cmd.ExecuteReader
            ' The inner Try makes sure the reader is closed even if a row fails. Rows added up to
            ' that point are kept, and the header row below is still built.
            Try
                While dr.Read
                    row = ds1.Tables("Detalle").NewRow
                    ' TIPO 1 is labelled as a credit note; every other value is labelled as a
                    ' receipt.
                    If dr("TIPO") = 1 Then
                        row("Campo1") = "NOTA DE CREDITO"
                    Else
                        row("Campo1") = "RECIBO"
                    End If

                    row("Campo2") = dr("FECHA")
                    row("Campo3") = dr("NUMTIPOCOMPRO")
                    row("Campo4") = dr("NUMNOTACREDITO")
                    row("Campo5") = dr("NUMCOBRADOR")
                    row("Campo6") = dr("DESCOBRADOR")
                    row("Campo7") = dr("NUMCLIENTE")
                    row("Campo8") = dr("CLIENTE")

                    ' Amounts already in the report currency are copied as they are. Others are
                    ' converted through the stored rate and divided by the report rate. For
                    ' example, 100 at COTIZACION1 7000 with cotizacion 7 gives 100 × 7000 / 7 =
                    ' 100000, rounded to canDecimales. A cotizacion of 0 raises a Decimal division
                    ' error, which the inner Catch reports and which ends the loop.
                    If codmoneda_informe = dr("CODMONEDA") Then
                        row("Numero1") = dr("IMPORTE")
                    Else
                        row("Numero1") = Math.Round(CDec(dr("IMPORTE")) * CDec(dr("COTIZACION1")) / cotizacion, canDecimales)
                    End If
                    ds1.Tables("Detalle").Rows.Add(row)
                End While
            Catch ex As Exception
                MsgBox(ex.ToString)
            Finally
                dr.Close()
            End Try
            ' Only Campo1 to Campo4, Campo7 and Campo8 are filled; Campo5 and Campo6 of the header
            ' stay empty.
            row = ds1.Tables("Cabecera").NewRow()
            row("Campo1") = EmpDescripcion
            row("Campo2") = moneda_descripcion
            row("Campo3") = fecha_desde
            row("Campo4") = fecha_hasta
            row("Campo7") = desdeCobrador
            row("Campo8") = hastaCobrador
            ds1.Tables("Cabecera").Rows.Add(row)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ' The connection opened at the start is closed whether the query succeeded or not.
            ser.Cerrar(sqlc)
        End Try
        Return ds1
    End Function

#End Region

End Class
