Imports BD.ConexionBD
Imports Funcion.Funcion
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports TxtMoneda.Moneda
Imports System.Drawing.Printing
Imports TicketCS.Ticket

Partial Public Class Informes
#Region "Variables"
#End Region

#Region "Variables Publicas"
#End Region

#Region "Variables Friends"

#End Region


#Region "Control de Caja Movimientos de Caja"

    ''' <summary>
    ''' Lists every invoice-collection income (TIPOINGRESO 0) with the sales it paid and the forms
    ''' of payment used, one Detalle row per sale or payment line. The outer reader stays open on
    ''' sqlc while the two inner queries run on sqlc1, since a SqlConnection without MARS allows one
    ''' open reader at a time. Every row carries three amounts: the original in Numero2, the
    ''' income's currency in Numero3 and the report currency in Numero4. The negated change goes in
    ''' Numero7 and Numero8.
    ''' </summary>
    Function infControlCargaMovimientosCaja(ByVal desdeCaja As String, ByVal hastaCaja As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal codMoneda As Long, ByVal moneda As String, ByVal cotizacion As String, ByVal canDecimalesInforme As Integer, ByVal canDecimalesIngreso As Integer, ByVal condiciones As String, ByVal CodTurnoDesde As Long, ByVal CodturnoHasta As Long, ByVal desturno1 As String, ByVal desturno2 As String, ByVal NUMAPERTURA As String) As DataSet
        ds.Clear()

#Region "Ingresos Facturas"
        sql = ""
        ' condiciones is appended raw after the company filter, so it must be empty or begin with
        ' AND. Change is negated so it subtracts when the report sums it. COTIZACION is the
        ' income's own rate.
        sql = "SELECT CONVERT(VARCHAR(10), CI.FECINGRESO, 103) AS FECINGRESO, " & vbCrLf & _
 "CI.NUMCAJA AS NUMCAJA, (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS NUMEROCAJA, " & vbCrLf & _
 "CI.CODINGRESO AS CODINGRESO, " & vbCrLf & _
 "CI.CODMONEDA AS CODMONEDAINGRESO, RTRIM(MI.NUMMONEDA) AS NUMMONEDAINGRESO, RTRIM(MI.DESMONEDA) AS DESMONEDAINGRESO, " & vbCrLf & _
 "CI.VUELTO * -1 AS VUELTO, " & vbCrLf & _
 "(CI.VUELTO * CI.COTIZACION1) * -1 AS VUELTOINFORME, " & vbCrLf & _
 "CI.COTIZACION1 AS COTIZACION, RTRIM(T.NUMTURNO) AS NUMTURNO, RTRIM(T.DESTURNO) AS DESTURNO, T.CODTURNO AS CODTURNO " & vbCrLf & _
 "FROM CAJAINGRESOS CI " & vbCrLf & _
 " INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & vbCrLf & _
 " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
 " INNER JOIN MONEDA MI ON CI.CODMONEDA = MI.CODMONEDA " & vbCrLf & _
 " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & vbCrLf & _
 " INNER JOIN TURNO T ON CI.CODTURNO = T.CODTURNO " & vbCrLf & _
 " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA= CI.NUMAPERTURA " & vbCrLf & _
 " WHERE CI.TIPOINGRESO = 0 " & vbCrLf & _
 " AND CI.CODEMPRESA = " & empCodigo & " " & condiciones & " " & vbCrLf & _
 "ORDER BY CAST(FECINGRESO AS DATETIME), NUMEROCAJA, CODTURNO, CODINGRESO "
#End Region

        Try
            ds.ReadXml(direccion)
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader()
            While dr.Read()

#Region "Ingreso Efectivo"
                sql = ""
                ' IMPORTE is the sale total in its own currency: exempt plus taxed plus tax, minus
                ' discount. Multiplying by the sale rate gives the base amount, and dividing that
                ' by the income rate expresses it in the income currency. Example: a total of 100
                ' at sale rate 7000 is 700000 in base, and with income rate 1 it stays 700000.
                sql = "SELECT CF.CODVENTA AS CODVENTA, RTRIM(TC.NUMTIPOCOMPRO) AS COMPROBANTE, RTRIM(V.NUMVENTA) AS NUMVENTA, " & vbCrLf & _
               "V.CODMONEDA AS CODMONEDA, RTRIM(MV.NUMMONEDA) AS NUMMONEDAVENTA, RTRIM(MV.DESMONEDA) AS DESMONEDAVENTA, " & vbCrLf & _
               "V.COTIZACION1 AS COTIZACION, " & vbCrLf & _
               "(V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) AS IMPORTE, " & vbCrLf & _
               "((V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) * V.COTIZACION1) AS IMPORTEFACTURA, " & vbCrLf & _
               "(((V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) * V.COTIZACION1) / CI.COTIZACION1) AS IMPORTEFACTURAINGRESO, " & vbCrLf & _
               "RTRIM(LTRIM(ISNULL((C.NOMBRE + ' ') ,'')))+ RTRIM(LTRIM(ISNULL(C.APELLIDO,''))) AS CLIENTE" & vbCrLf & _
               "FROM CAJAINGRESOS CI " & vbCrLf & _
               " INNER JOIN CAJAFACTURASCOBRADAS CF ON CI.CODINGRESO = CF.CODINGRESO " & vbCrLf & _
               " INNER JOIN VENTAS V ON CF.CODVENTA = V.CODVENTA " & vbCrLf & _
               " INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
               " INNER JOIN MONEDA MV ON V.CODMONEDA = MV.CODMONEDA " & vbCrLf & _
               " INNER JOIN CLIENTES C ON C.CODCLIENTE = V.CODCLIENTE " & vbCrLf & _
               "WHERE CI.CODINGRESO = " & dr("CODINGRESO") & " " & vbCrLf & _
               "ORDER BY NUMVENTA"


                Try
                    ser.Abrir(sqlc1)
                    cmd1.Connection = sqlc1
                    cmd1.CommandText = sql
                    dr1 = cmd1.ExecuteReader
                    While dr1.Read
                        row = ds.Tables("Detalle").NewRow
                        ' Each sale row repeats the income's date, box, currency, rate, change and
                        ' shift so the report can group the lines under their income.
                        row("Campo1") = dr("FECINGRESO")
                        row("Campo2") = dr("NUMEROCAJA")
                        row("Numero1") = dr("CODINGRESO")
                        row("Campo3") = dr("NUMMONEDAINGRESO")
                        row("Campo4") = dr("DESMONEDAINGRESO")
                        row("Numero5") = dr("COTIZACION")
                        row("Numero7") = dr("VUELTO")
                        ' Change in the report currency is left unchanged when the income is
                        ' already in that currency. Otherwise the base change is divided by the
                        ' report rate and rounded to canDecimalesInforme.
                        If codMoneda = dr("CODMONEDAINGRESO") Then
                            row("Numero8") = dr("VUELTO")
                        Else
                            row("Numero8") = Math.Round(dr("VUELTOINFORME") / cotizacion, canDecimalesInforme)
                        End If
                        row("Campo8") = dr("NUMTURNO")
                        row("Campo9") = dr("DESTURNO")

                        row("Campo5") = dr1("COMPROBANTE")
                        row("Campo6") = dr1("NUMVENTA")
                        row("Campo7") = dr1("NUMMONEDAVENTA")
                        row("Numero6") = dr1("COTIZACION")
                        row("Campo10") = dr1("CLIENTE")
                        row("Numero2") = dr1("IMPORTE")
                        ' When the sale is in the income's currency, its total is used as is.
                        ' Otherwise, the DECIMALES value of the income currency, read through
                        ' funcion.Descripcion_Tabla for every such row, decides the rounding: 0
                        ' rounds to whole units, and any other value rounds to canDecimalesIngreso
                        ' places.
                        If dr("CODMONEDAINGRESO") = dr1("CODMONEDA") Then
                            row("Numero3") = dr1("IMPORTE")
                        Else
                            If CDbl(funcion.Descripcion_Tabla("DECIMALES", "MONEDA", "CODMONEDA", CStr(dr("CODMONEDAINGRESO")), empCodigo)) = 0 Then
                                row("Numero3") = Math.Round(dr1("IMPORTEFACTURAINGRESO"), 0)
                            Else
                                row("Numero3") = Math.Round(dr1("IMPORTEFACTURAINGRESO"), canDecimalesIngreso)
                            End If
                        End If
                        ' Report-currency amount, built from the base value and the report rate in
                        ' the same way as for the change.
                        If codMoneda = dr1("CODMONEDA") Then
                            row("Numero4") = dr1("IMPORTE")
                        Else
                            row("Numero4") = Math.Round(dr1("IMPORTEFACTURA") / cotizacion, canDecimalesInforme)
                        End If
                        ' Numero10 tells the two row kinds apart: 1 for sales paid, 2 for payment
                        ' lines.
                        row("Numero10") = 1
                        ds.Tables("Detalle").Rows.Add(row)

                    End While

                Catch ez As Exception
                    ' A failure while reading one income's sales is shown and skipped. The loop
                    ' goes on to that income's payment lines and then to the next income.
                    MsgBox(ez.ToString)
                Finally
                    ' The inner reader is closed before sqlc1 runs the next inner query.
                    dr1.Close()
                End Try
#End Region

                sql = ""
                ' Payment lines of the same income. IMPORTE is in the payment currency, and
                ' multiplying by its rate gives the base amount. Dividing that by the income rate
                ' gives the income currency, the same chain as for sales.
                sql = "SELECT RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO, CFC.CODMONEDA AS CODMONEDA, RTRIM(MF.NUMMONEDA) AS NUMMONEDAFORMACOBRO, RTRIM(MF.DESMONEDA) AS DESMONEDAFORMACOBRO, CFC.COTIZACION1 AS COTIZACION, CFC.IMPORTE AS IMPORTE, " & _
                "(CFC.IMPORTE * CFC.COTIZACION1) AS IMPORTEFORMACOBRO, " & _
                "(CFC.IMPORTE * CFC.COTIZACION1 / CI.COTIZACION1) AS IMPORTEFORMACOBROINGRESO " & _
                "FROM CAJAINGRESOS CI, CAJAFORMACOBRO CFC, TIPOFORMACOBRO TF, MONEDA MF " & _
                "WHERE CI.CODINGRESO = CFC.CODINGRESO AND CFC.CODFORCOBRO = TF.CODFORCOBRO AND CFC.CODMONEDA = MF.CODMONEDA AND CI.CODINGRESO = " & dr("CODINGRESO") & " ORDER BY CODFORMACOBRO"
                Try
                    ser.Abrir(sqlc1)
                    cmd1.Connection = sqlc1
                    cmd1.CommandText = sql
                    dr1 = cmd1.ExecuteReader
                    While dr1.Read
                        row = ds.Tables("Detalle").NewRow
                        row("Campo1") = dr("FECINGRESO")
                        row("Campo2") = dr("NUMEROCAJA")
                        row("Numero1") = dr("CODINGRESO")
                        row("Campo3") = dr("NUMMONEDAINGRESO")
                        row("Campo4") = dr("DESMONEDAINGRESO")
                        row("Numero5") = dr("COTIZACION")
                        row("Numero7") = dr("VUELTO")
                        If codMoneda = dr("CODMONEDAINGRESO") Then
                            row("Numero8") = dr("VUELTO")
                        Else
                            row("Numero8") = Math.Round(dr("VUELTOINFORME") / cotizacion, canDecimalesInforme)
                        End If
                        row("Campo8") = dr("NUMTURNO")
                        row("Campo9") = dr("DESTURNO")

                        ' Payment rows set no sale number or client, so Campo6 and Campo10 stay
                        ' empty on them.
                        row("Campo5") = dr1("NUMFORCOBRO")
                        row("Campo7") = dr1("NUMMONEDAFORMACOBRO")
                        row("Numero6") = dr1("COTIZACION")
                        row("Numero2") = dr1("IMPORTE")
                        ' Income-currency and report-currency conversions follow the same rules as
                        ' the sale rows above.
                        If dr("CODMONEDAINGRESO") = dr1("CODMONEDA") Then
                            row("Numero3") = dr1("IMPORTE")
                        Else
                            If CDbl(funcion.Descripcion_Tabla("DECIMALES", "MONEDA", "CODMONEDA", CStr(dr("CODMONEDAINGRESO")), empCodigo)) = 0 Then
                                row("Numero3") = Math.Round(dr1("IMPORTEFORMACOBROINGRESO"), 0)
                            Else
                                row("Numero3") = Math.Round(dr1("IMPORTEFORMACOBROINGRESO"), canDecimalesIngreso)
                            End If
                        End If
                        If codMoneda = dr1("CODMONEDA") Then
                            row("Numero4") = dr1("IMPORTE")
                        Else

                            row("Numero4") = Math.Round(dr1("IMPORTEFORMACOBRO") / cotizacion, canDecimalesInforme)
                        End If
                        row("Numero10") = 2
                        ds.Tables("Detalle").Rows.Add(row)
                    End While
                Catch ez As Exception
                    MsgBox(ez.ToString)
                Finally
                    dr1.Close()
                End Try
            End While
            ' The header row with the filters and report rate is added once, after all incomes are
            ' processed.
            row = ds.Tables("Cabecera").NewRow
            row("Campo1") = empDescripcion
            row("Campo2") = desdeFecha
            row("Campo3") = hastaFecha
            row("Campo4") = desdeCaja
            row("Campo5") = hastaCaja
            row("Campo6") = moneda
            row("Campo7") = desturno1
            row("Campo8") = desturno2
            row("Numero2") = cotizacion
            row("Campo9") = NUMAPERTURA
            ds.Tables("Cabecera").Rows.Add(row)
        Catch ex As Exception
            ' An error in the outer query is shown, and the partly filled ds is returned.
            MsgBox(ex.ToString)
        Finally
            ' Both connections are handed to ser.Cerrar whatever the outcome.
            ser.Cerrar(sqlc)
            ser.Cerrar(sqlc1)
        End Try
        Return ds
    End Function

#End Region

End Class
