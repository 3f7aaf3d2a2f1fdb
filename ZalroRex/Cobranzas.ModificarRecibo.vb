' Applies a receipt's payments to the invoice and promissory-note instalments it settles, inside
' one SQL transaction on a connection taken from ser. Modificar_Recibo makes two passes over
' DetFactura. The first pass spreads each payment form's balance across the instalments in order
' and lowers the collection's SALDOCOBRO for that form. The second pass applies each instalment's
' impRecibo amount: it lowers SALDORECIBO and the instalment's balance, and records the
' application under one CodAplicacion. Every statement runs on one reused command, so
' AsignarParametro updates parameters that already exist instead of adding them again.
Imports System.Data.SqlClient
Imports Funcion
Imports BD

Partial Public Class Cobranzas

#Region "Recibo"

    ''' <summary>
    ''' Amounts in DetFactura are in each instalment's own currency. COTIZACIONDEBITO turns them
    ''' into the amounts compared with a payment form's SaldoFC, and the form's Cotizacion1 turns
    ''' those into the form's currency. Returns True after the commit, and False after a rollback
    ''' and a message box. Rows of DetFactura have their Importe lowered in place.
    ''' </summary>
    Function Modificar_Recibo(ByVal CodCobranza As Long, ByVal CodUsuario As Long, ByVal CodSucursal As Long, ByVal CodEmpresa As Long, ByVal CodComprobante As Long, ByVal NumComprobante As String, ByVal TipoCobro As String, ByVal FechaCobro As String, ByVal TotalDescuento As Decimal, ByVal CodMonedaCobro As Long, ByVal Cotizacion1MR As String, ByVal Cotizacion2MR As String, ByVal CodCliente As Long, ByVal CodCobrador As Long, ByVal detFormaCobro As DataTable, ByVal DetFactura As DataTable, ByVal DetCheque As DataTable, ByVal DetTarjeta As DataTable, ByVal DetNCredito As DataTable, ByVal DetDefinido As DataTable, ByVal canDecimalRecibo As Integer, ByVal Vuelto As Decimal) As Boolean
        ' Connection, command and transaction are set up before the Try, so a failure here reaches
        ' the caller directly, without the message box and without the Finally that closes the
        ' connection.
        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir
        Dim com As SqlCommand = cnn.CreateCommand()
        Dim tran As SqlTransaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "GeneraCobro")
        com.Connection = cnn
        com.Transaction = tran
        ' Added once and never changed afterwards; the If supplies empty text instead of Nothing
        ' so the parameter always carries a value.
        com.Parameters.AddWithValue("@FechaCobro", If(FechaCobro, ""))
        Dim Resultado As Boolean
        ' The application code is read at the start of the Try below.
        Dim CodAplicacion As Long
        Dim Cotizacion1hoy As String
        Dim Cotizacion2hoy As String
        Dim Cotizacion1recibohoy As String
        Dim Cotizacion2recibohoy As String
        Dim Monto As String
        Dim CodFormaCobro As Long
        Dim CantidadDecimales As Integer
        Dim CantidadDecimalesPrincipal As Integer
        Dim MontoDes As Decimal
        Dim cuotaCompleta As Integer
        Dim cuotaCompleta2 As Integer
        Dim imp As Decimal
        Dim imp1 As Decimal
        Dim impAplicado As Decimal
        Dim dfila As Integer
        Dim sdfila, sdfila2 As Integer


        Dim Cotizacion1 As Decimal
        Dim Cotizacion2 As Decimal
        Dim Cotizaciondia As Decimal

        Dim Salir As Integer

        Dim Recibo As Decimal
        Try
            ' Read inside the transaction, locking APLICACIONRECIBO until the commit, so an application
            ' saved at the same time waits and takes the following number. A result of 0 after
            ' adding one is replaced with 1, so the application code is never 0.
            com.CommandText = "SELECT ISNULL(MAX(CODAPLICACION), 0) + 1 FROM APLICACIONRECIBO WITH (UPDLOCK, HOLDLOCK)"
            CodAplicacion = com.ExecuteScalar()
            If CodAplicacion = 0 Then
                CodAplicacion = 1
            End If
            Dim Cotizacion1rec As String
            Dim Cotizacion2rec As String

            Dim CodMoneda As Integer
            Dim codMonedaCuota As Long
            Dim SaldoCobroobservacion As Decimal
            Dim dfila2 As Integer
            dfila = 0
            dfila2 = 0
            sdfila = 0
            sdfila2 = 0
            Dim Cotizacion As Decimal

            Dim cantdecimal As Integer
            Dim cantdecimalindice As Integer
            Dim MontoCobroDebitoDesc As Decimal
            Dim despacion As Integer
            Dim CodMonedaPagoQuedan As Long
            Dim cotdia As Decimal
            Dim cantidaddecimalesindice As Integer
            Dim Cotdiaindice As Decimal
            Dim CodMonendadeindice As Long
            Dim imptot As Decimal
            Dim impn As Decimal
            Dim Cuota As Long
            Dim CodAfectada As Long
            Dim CodMoneda2 As String
            Dim cadena As String
            Dim cadena2 As String
            Dim cadena3 As String
            Dim CotizacionVenta As Decimal
            Dim cantidaddecimalmonedaprincipal As Integer
            Dim ImporteCobrar As Decimal
            ' What earlier payment forms of the first pass already took of each instalment, in its
            ' currency, so a later form only takes what is left of it.
            Dim aplicado(DetFactura.Rows.Count - 1) As Decimal
            ' First pass: each payment form takes instalments from dfila onward, continuing where
            ' the previous form stopped. dfila2 records that the previous form ran out of balance
            ' before the instalments did.
            If detFormaCobro.Rows.Count > 0 Then
                For Lc = 0 To detFormaCobro.Rows.Count - 1
                    Monto = detFormaCobro.Rows(Lc).Item("importe")
                    CodMoneda = detFormaCobro.Rows(Lc).Item("CodMoneda")
                    Monto = Monto.Replace(".", "")
                    Monto = Monto.Replace(",", ".")
                    CodFormaCobro = detFormaCobro.Rows(Lc).Item("CodTipoCobro")
                    Cotizacion1 = detFormaCobro.Rows(Lc).Item("cotizacion1")
                    Cotizacion2 = detFormaCobro.Rows(Lc).Item("cotizacion2")
                    Cotizacion1hoy = detFormaCobro.Rows(Lc).Item("cotizacion1hoy")
                    Cotizacion2hoy = detFormaCobro.Rows(Lc).Item("cotizacion2hoy")
                    Cotizacion1recibohoy = detFormaCobro.Rows(Lc).Item("cotizacion1recibohoy")
                    Cotizacion2recibohoy = detFormaCobro.Rows(Lc).Item("cotizacion2recibohoy")
                    CantidadDecimales = detFormaCobro.Rows(Lc).Item("CantidadDecimales")
                    ' Rates arrive as es-PY text and are rewritten with a dot decimal, so 7.350,25
                    ' becomes 7350.25; the values left by the last form are written into
                    ' APLICACIONRECIBO in the second pass.
                    Cotizacion1hoy = Cotizacion1hoy.Replace(".", "")
                    Cotizacion1hoy = Cotizacion1hoy.Replace(",", ".")
                    Cotizacion2hoy = Cotizacion2hoy.Replace(".", "")
                    Cotizacion2hoy = Cotizacion2hoy.Replace(",", ".")
                    Cotizacion1recibohoy = Cotizacion1recibohoy.Replace(".", "")
                    Cotizacion1recibohoy = Cotizacion1recibohoy.Replace(",", ".")
                    Cotizacion2recibohoy = Cotizacion2recibohoy.Replace(".", "")
                    Cotizacion2recibohoy = Cotizacion2recibohoy.Replace(",", ".")
                    sql = ""
                    If DetFactura.Rows.Count > 0 Then
                        ' MontoDes is what this payment form still has to spread, on the same
                        ' scale as the instalment amounts after multiplying by COTIZACIONDEBITO.
                        MontoDes = detFormaCobro.Rows(Lc).Item("SaldoFC")
                        cantdecimal = detFormaCobro.Rows(Lc).Item("DecimalMonedaPrincipal")
                        ' A form that ran out stops with dfila one past the last instalment it
                        ' touched; stepping back one resumes on that instalment, which may be only
                        ' partly covered.
                        If dfila2 <> 0 Then
                            If dfila > 0 Then
                                dfila = dfila - 1
                            End If
                        End If
                        If dfila = DetFactura.Rows.Count Then
                            Exit For
                        End If
                        For df = dfila To DetFactura.Rows.Count - 1
                            dfila = df
                            ' Once MontoDes reaches 0, the next row ends this form's loop with
                            ' dfila2 set, so the following form knows to step back.
                            If MontoDes > 0 Then
                                dfila2 = 0
                                codMonedaCuota = DetFactura.Rows(df).Item("CODMONEDA")
                                cotdia = DetFactura.Rows(df).Item("COTIZACIONDEBITO")
                                ' imp is what is left of the instalment in its own currency after
                                ' earlier forms took their share; a result of 0 or less skips the
                                ' row.
                                imp = DetFactura.Rows(df).Item("Importe") - aplicado(df)
                                SaldoCobroobservacion = DetFactura.Rows(df).Item("SALDOMONEDAPRINCIPAL")
                                Cuota = DetFactura.Rows(df).Item("CUOTA")
                                Cotizacion = DetFactura.Rows(df).Item("CotizacionDia")
                                cantdecimalindice = DetFactura.Rows(df).Item("CantidadDecimales")
                                If imp > 0 Then
                                    imp1 = imp
                                    ' Example: imp 100 at COTIZACIONDEBITO 5000 with 0 decimals
                                    ' gives imp1 500000. With MontoDes 300000, imp1 is cut to
                                    ' 300000 and MontoDes becomes 0; with MontoDes 600000,
                                    ' MontoDes drops to 100000 and the instalment counts as
                                    ' complete. Math.Round without a MidpointRounding argument
                                    ' rounds halves to even.
                                    imp1 = Math.Round(imp1 * cotdia, cantdecimalindice)

                                    If imp1 > MontoDes Then
                                        imp1 = MontoDes
                                        MontoDes = 0
                                    Else
                                        If imp1 <= MontoDes Then
                                            MontoDes = MontoDes - imp1
                                            cuotaCompleta = 1
                                        End If
                                    End If
                                    ImporteCobrar = imp1
                                    ' impn expresses the amount taken in the payment form's
                                    ' currency with Cotizacion1 and its decimals, while imptot and
                                    ' imp1 bring it back to the instalment's currency. In the
                                    ' example, 300000 / 5000 gives 60, leaving 40 of the 100 for
                                    ' the next form.
                                    impn = Math.Round(imp1 / Cotizacion1, CantidadDecimales)
                                    imptot = Math.Round(imp1 / cotdia, cantdecimalindice)
                                    imp1 = Math.Round(imp1 / cotdia, cantdecimalindice)
                                    ' For a complete instalment, converting back can round above
                                    ' imp; the value is cut to imp so the amount recorded in
                                    ' aplicado matches the instalment's remainder.
                                    If cuotaCompleta = 1 Then
                                        If imp < imptot Then
                                            imptot = imp
                                            imp1 = imp
                                        End If
                                    End If
                                    aplicado(df) = aplicado(df) + imp1
                                    cadena = imp1.ToString(formato)
                                    cadena2 = imptot.ToString(formato)
                                    cadena3 = impn.ToString(formato)
                                    ' Decimal-to-text is written in es-PY (formato), whatever the
                                    ' current culture, and is then cleaned like the input strings:
                                    ' 1234,5 becomes 1234.5.
                                    cadena = cadena.Replace(".", "")
                                    cadena = cadena.Replace(",", ".")
                                    cadena2 = cadena2.Replace(".", "")
                                    cadena2 = cadena2.Replace(",", ".")
                                    cadena3 = cadena3.Replace(".", "")
                                    cadena3 = cadena3.Replace(",", ".")
                                    sql = ""
                                    AsignarParametro(com, "@MonCodMoneda", detFormaCobro.Rows(Lc).Item("CodMoneda"))
                                    AsignarParametro(com, "@CodForCobro", detFormaCobro.Rows(Lc).Item("CodTipoCobro"))
                                    ' Lowers SALDOCOBRO by impn only on the collection row for
                                    ' this form's currency and payment type. cadena3 is the
                                    ' cleaned decimal text, concatenated into the statement next
                                    ' to the numeric codes.
                                    sql = "UPDATE COBRANZAS SET SALDOCOBRO = SALDOCOBRO - " & cadena3 & " WHERE CODCOBRANZA = " & CodCobranza & " and MON_CODMONEDA = @MonCodMoneda and CODFORCOBRO = @CodForCobro AND CODEMPRESA = " & CodEmpresa & ""
                                    com.CommandText = sql
                                    com.ExecuteNonQuery()

                                End If
                            Else
                                dfila2 = 1
                                Exit For
                            End If
                        Next

                    End If
                Next
            End If
            ' Second pass: impRecibo on each instalment is the amount this receipt applies to it,
            ' in the instalment's currency, and it is used as given, without the conversions of
            ' the first pass.
            If DetFactura.Rows.Count > 0 Then
                If dfila2 <> 0 Then
                    If dfila > 0 Then
                        dfila = dfila - 1
                    End If
                End If
                For p = 0 To DetFactura.Rows.Count - 1
                    imp = DetFactura.Rows(p).Item("impRecibo")
                    dfila = p
                    ' Rows are taken in order, and the pass ends at the first one whose impRecibo
                    ' is 0 or less, so later rows are not applied even if they carry an amount.
                    If imp > 0 Then
                        dfila2 = 0
                        codMonedaCuota = DetFactura.Rows(p).Item("CODMONEDA")
                        cotdia = DetFactura.Rows(p).Item("COTIZACIONDEBITO")
                        imptot = DetFactura.Rows(p).Item("Importe")
                        SaldoCobroobservacion = DetFactura.Rows(p).Item("SALDOMONEDAPRINCIPAL")
                        Cuota = DetFactura.Rows(p).Item("CUOTA")
                        Cotizacion = DetFactura.Rows(p).Item("CotizacionDia")
                        cantidaddecimalmonedaprincipal = DetFactura.Rows(p).Item("CantidadDecimales")
                        ' impAplicado becomes the smaller of Importe and impRecibo: Importe 100
                        ' with impRecibo 40 applies 40, while impRecibo 150 applies 100.
                        If imptot > 0 Then
                            impAplicado = imptot
                            If impAplicado > imp Then
                                impAplicado = imp
                                imp = 0
                            Else
                                If impAplicado <= imp Then
                                    imp = imp - impAplicado
                                    cuotaCompleta2 = 1
                                End If
                            End If
                            impn = impAplicado
                            If cuotaCompleta2 = 1 Then
                                If imptot < impn Then
                                    impn = imptot
                                    impAplicado = imptot
                                End If
                            End If
                            CodMoneda2 = DetFactura.Rows(p).Item("CodMoneda")
                            AsignarParametro(com, "@CodVenta", DetFactura.Rows(p).Item("Codventa"))
                            AsignarParametro(com, "@Cuota", DetFactura.Rows(p).Item("Cuota"))
                            AsignarParametro(com, "@CodPagare", DetFactura.Rows(p).Item("CodPagare"))
                            ' These rates are the ones left by the last payment form of the first
                            ' pass; if detFormaCobro had no rows they were never set, and the If
                            ' sends empty text.
                            AsignarParametro(com, "@Cotizacion1hoy", If(Cotizacion1hoy, ""))
                            AsignarParametro(com, "@Cotizacion2hoy", If(Cotizacion2hoy, ""))
                            AsignarParametro(com, "@Cotizacion1recibohoy", If(Cotizacion1recibohoy, ""))
                            AsignarParametro(com, "@Cotizacion2recibohoy", If(Cotizacion2recibohoy, ""))
                            cadena = impAplicado.ToString(formato)
                            cadena2 = impn.ToString(formato)
                            cadena = cadena.Replace(".", "")
                            cadena = cadena.Replace(",", ".")
                            cadena2 = cadena2.Replace(".", "")
                            cadena2 = cadena2.Replace(",", ".")
                            sql = ""
                            ' SALDORECIBO is lowered with no currency or payment-type filter,
                            ' unlike SALDOCOBRO in the first pass.
                            sql = "UPDATE COBRANZAS SET SALDORECIBO = SALDORECIBO - " & cadena2 & " WHERE CODCOBRANZA = " & CodCobranza & " AND CODEMPRESA = " & CodEmpresa & ""
                            com.CommandText = sql
                            com.ExecuteNonQuery()
                            ' CodPagare 0 marks an invoice instalment kept in FACTURACOBRAR; any
                            ' other value marks a promissory-note instalment in PAGARECUOTAS and
                            ' PAGARE. The same value is stored as TIPOAFECTADO.
                            If DetFactura.Rows(p).Item("CodPagare") = 0 Then
                                sql = ""
                                sql = "SELECT MAX(CODAFECTADA)AS MAXAFECTADA FROM FACTURAAFECTADA"
                                com.CommandText = sql
                                ' The next key is read as MAX plus one. If the read fails, the
                                ' exception is swallowed and CodAfectada keeps the value it got
                                ' for an earlier row, or becomes 1 if it is still 0.
                                dr = com.ExecuteReader
                                Try
                                    dr.Read()
                                    CodAfectada = dr("MAXAFECTADA") + 1
                                Catch ex As Exception
                                Finally
                                    dr.Close()
                                    If CodAfectada = 0 Then
                                        CodAfectada = 1
                                    End If
                                End Try
                                sql = ""
                                ' CodMoneda and CodFormaCobro here are the values of the last
                                ' payment form handled in the first pass; cadena is impAplicado in
                                ' the cleaned decimal text.
                                sql = "INSERT INTO FACTURAAFECTADA(CODAFECTADA, CODCOBRANZA, CODVENTA, CODNUMEROCUOTA, CODMONEDA, CODFORCOBRO, IMPORTE, CODUSUARIO, CODEMPRESA, FECGRA) VALUES(" & CodAfectada & ", " & CodCobranza & ", @CodVenta, @Cuota, " & CodMoneda & ", " & CodFormaCobro & ", " & cadena & ", " & CodUsuario & ", " & CodEmpresa & ", Getdate())"
                                com.CommandText = sql
                                com.ExecuteNonQuery()
                                sql = ""
                                ' The instalment balance is lowered by impn, which equals
                                ' impAplicado once the clamp above has run.
                                sql = "UPDATE FACTURACOBRAR SET SALDOCUOTA = SALDOCUOTA- " & cadena2 & " WHERE CODVENTA = @CodVenta AND CODNUMEROCUOTA = @Cuota"
                                com.CommandText = sql
                                com.ExecuteNonQuery()

                                sql = ""
                                ' Every application row written by this call shares the
                                ' CodAplicacion read at the start, which groups them as one
                                ' application.
                                sql = "INSERT INTO APLICACIONRECIBO(CODAPLICACION, CODAFECTADA, CODCOBRANZA, CODMONEDA, CODFORCOBRO, FECHAAPLICACION, " & _
                                        "TIPOAFECTADO, COTIZACION1, COTIZACION2, CODUSUARIO, CODEMPRESA, COTIZACION1REC, COTIZACION2REC, CODVENTA, CODNUMCUOTA, IMPMONCOBRO) VALUES(" & CodAplicacion & ", " & CodAfectada & ", " & CodCobranza & ",  " & CodMoneda & ", " & CodFormaCobro & ", @FechaCobro, @CodPagare, @Cotizacion1hoy, @Cotizacion2hoy, " & CodUsuario & ", " & CodEmpresa & ",  @Cotizacion1recibohoy, @Cotizacion2recibohoy, @CodVenta, @Cuota, " & cadena & ")"
                                com.CommandText = sql
                                com.ExecuteNonQuery()
                                ' The DataTable is the caller's object, so this lower Importe
                                ' remains visible to the caller even when the transaction is later
                                ' rolled back.
                                DetFactura.Rows(p).Item("Importe") = DetFactura.Rows(p).Item("Importe") - impn
                            Else
                                sql = ""
                                sql = "SELECT MAX(CODAFECTADA2)AS MAXAFECTADA FROM FACTURAAFECTADA2"
                                com.CommandText = sql
                                ' Same MAX-plus-one numbering and fallback as the invoice branch,
                                ' here on FACTURAAFECTADA2.
                                dr = com.ExecuteReader
                                Try
                                    dr.Read()
                                    CodAfectada = dr("MAXAFECTADA") + 1
                                Catch ex As Exception
                                Finally
                                    dr.Close()
                                    If CodAfectada = 0 Then
                                        CodAfectada = 1
                                    End If
                                End Try
                                sql = ""
                                sql = "INSERT INTO FACTURAAFECTADA2(CODAFECTADA2, CODCOBRANZA, CODPAGARE, NUMEROCUOTA, CODMONEDA, CODFORCOBRO, IMPORTE, CODUSUARIO, CODEMPRESA, FECGRA) VALUES(" & CodAfectada & ", " & CodCobranza & ", @CodPagare, @Cuota, " & CodMoneda & ", " & CodFormaCobro & ", " & cadena & ", " & CodUsuario & ", " & CodEmpresa & ", Getdate())"
                                com.CommandText = sql
                                com.ExecuteNonQuery()
                                sql = ""
                                ' The note instalment and the whole note balance drop by the same
                                ' amount, so SALDOPAGARE keeps matching the sum of its
                                ' instalments' reductions.
                                sql = "UPDATE PAGARECUOTAS SET SALDO = SALDO- " & cadena2 & " WHERE CODPAGARE = @CodPagare AND NUMEROCUOTA = @Cuota"
                                com.CommandText = sql
                                com.ExecuteNonQuery()

                                sql = ""
                                sql = "UPDATE PAGARE SET SALDOPAGARE = SALDOPAGARE- " & cadena2 & " WHERE CODPAGARE = @CodPagare"
                                com.CommandText = sql
                                com.ExecuteNonQuery()
                                ' Same application row as the invoice branch, with TIPOAFECTADO
                                ' holding the note's code instead of 0.
                                sql = "INSERT INTO APLICACIONRECIBO(CODAPLICACION, CODAFECTADA, CODCOBRANZA, CODMONEDA, CODFORCOBRO, FECHAAPLICACION, " & _
                                        "TIPOAFECTADO, COTIZACION1, COTIZACION2, CODUSUARIO, CODEMPRESA, COTIZACION1REC, COTIZACION2REC, CODVENTA, CODNUMCUOTA, IMPMONCOBRO) VALUES(" & CodAplicacion & ", " & CodAfectada & ", " & CodCobranza & ",  " & CodMoneda & ", " & CodFormaCobro & ", @FechaCobro, @CodPagare, @Cotizacion1hoy, @Cotizacion2hoy, " & CodUsuario & ", " & CodEmpresa & ",  @Cotizacion1recibohoy, @Cotizacion2recibohoy, @CodVenta, @Cuota, " & cadena & ")"
                                com.CommandText = sql
                                com.ExecuteNonQuery()
                                DetFactura.Rows(p).Item("Importe") = DetFactura.Rows(p).Item("Importe") - impn
                            End If

                        End If
                    Else
                        dfila2 = 1
                        Exit For
                    End If
                Next
            End If
            ' The commit comes only after both passes, so a failure in any statement undoes every
            ' update and insert made by this call.
            tran.Commit()
            Resultado = True
        Catch ex As System.Exception
            Try
                ' Rolls back by the name given at BeginTransaction. Only a SqlException from the
                ' rollback is caught. If the transaction still has its connection, that error is
                ' shown and False returned, and the Finally still runs; otherwise the original
                ' error is shown below.
                tran.Rollback("GeneraCobro")
            Catch ex2 As System.Data.SqlClient.SqlException
                If tran.Connection IsNot Nothing Then
                    MsgBox("Error" + vbCrLf + ex2.Message)
                    Resultado = False
                    Return Resultado
                End If
            End Try
            MsgBox("Error" + vbCrLf + ex.Message)
            Resultado = False
        Finally
            ' Runs on every exit from the Try, including the early return in the Catch; the
            ' connection is closed and then passed to ser.Cerrar.
            cnn.Close()
            ser.Cerrar(cnn)
        End Try
        Return Resultado
    End Function

    ''' <summary>
    ''' Sets a parameter by name and adds it only the first time. The single command is reused for
    ''' every statement and instalment, and adding the name again would put two parameters with that
    ''' name on it.
    ''' </summary>
    Private Sub AsignarParametro(ByVal com As SqlCommand, ByVal nombre As String, ByVal valor As Object)
        If com.Parameters.Contains(nombre) Then
            com.Parameters(nombre).Value = valor
        Else
            com.Parameters.AddWithValue(nombre, valor)
        End If
    End Sub

#End Region
End Class
