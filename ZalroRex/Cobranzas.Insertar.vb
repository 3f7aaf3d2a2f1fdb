' Saves one collection receipt in a single SQL Server transaction. It takes a new receipt number,
' writes one COBRANZAS row per distinct currency and payment form, and spreads each payment row's
' main-currency amount over the listed sale or promissory-note installments in order. It then
' records cheques, cards, credit notes and defined items under the same number. Amounts arrive as
' text with "," decimals and "." grouping and are rewritten before being sent. DetFactura's
' Importe column is lowered as installments are paid, which carries the remaining balances from
' one payment row to the next, and the result is the receipt number after commit or 0 after a
' rollback and an error message.
Imports System.Data.SqlClient

Partial Public Class Cobranzas

#Region " METODOS PUBLICOS "

#Region "Generar Cobros"

    ''' <summary>
    ''' Takes every piece of one receipt as DataTables the caller has already built and returns the
    ''' new CODCOBRANZA on commit or 0 on any failure, so callers must treat 0 as "nothing saved".
    ''' The payment rows in detFormaCobro drive everything: each one's main-currency amount is
    ''' applied to the DetFactura rows in order. The cheque, card, credit-note and defined tables
    ''' are only read when detFormaCobro has at least one row. Text amounts are expected in the
    ''' "1.234,50" style.
    ''' </summary>
    Public Function Insertar(ByVal CodUsuario As Long, ByVal CodSucursal As Long, ByVal CodEmpresa As Long, ByVal CodComprobante As Long, ByVal NumComprobante As String, ByVal TipoCobro As String, ByVal FechaCobro As String, ByVal TotalDescuento As Decimal, ByVal CodMonedaCobro As Long, ByVal Cotizacion1MR As String, ByVal Cotizacion2MR As String, ByVal CodCliente As Long, ByVal CodCobrador As Long, ByVal detFormaCobro As DataTable, ByVal DetFactura As DataTable, ByVal DetCheque As DataTable, ByVal DetTarjeta As DataTable, ByVal DetNCredito As DataTable, ByVal DetDefinido As DataTable, ByVal canDecimalRecibo As Integer, ByVal Vuelto As Decimal, ByVal FechaProceso As String) As Long

        Dim comando As SqlCommand

        ' The SqlConnection created here is replaced at once by the one ser.Abrir returns;
        ' BeginTransaction below needs that connection to be open already.
        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir
        comando = cnn.CreateCommand

        Dim tr As SqlTransaction
        ' The name "GeneraCobro" is also passed to Rollback in the Catch, so the two must stay
        ' equal.
        tr = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "GeneraCobro")
        comando.Connection = cnn
        ' Every statement in this method reuses this one command object, which keeps them all
        ' inside tr; SqlClient refuses to run a command that lacks the transaction while one is
        ' pending on its connection. Parameters are cleared before each new statement because the
        ' same collection is reused.
        comando.Transaction = tr

        ' The new receipt number is the current maximum plus one, read at the start of the Try below.
        Dim NroCobro As Long
        ' Stays 0 unless the commit succeeds, so it doubles as the success flag returned at the
        ' end.
        Dim CodCobranza As Long
        ' x holds the DetFactura index where allocation resumes for the next payment row; its
        ' value persists across iterations of the act loop.
        Dim x As Integer
        Dim codmoneda As Long
        Dim cotizd As Decimal
        Dim canimporM1 As Decimal
        Dim canimporM As Decimal
        Dim importe As Decimal
        Dim SaldoMonedaPrincipal As Decimal
        Dim z As Integer
        Dim cuota As Long
        Dim cotdia As Decimal
        Dim cantdec As Integer
        Dim actualizaCant As Integer
        Dim MaxAfectada As Long
        Dim count2 As Integer
        Dim count3 As Integer
        Dim CodestadoPendiente As Long
        Dim Cotizacion1 As String
        Dim Cotizacion2 As String
        Dim Importe3 As String
        Dim estadoTarjeta As Long
        Dim importe4 As String
        Dim Cotizacion3 As String
        Dim Cotizacion4 As String
        Dim estadoNota As Long
        Dim count4 As Integer
        Dim importe5 As String
        Dim Cotizacion5 As String
        Dim Cotizacion6 As String
        Dim MaxIdDefinido As Long
        Dim count5 As Integer
        Dim ImporteDefinido As String
        Dim CotizacionMR1 As String
        Dim CotizacionMR2 As String
        Try
            ' Read inside the transaction, locking COBRANZAS until the commit, so a receipt saved at
            ' the same time waits and takes the following number. A result of 0 is turned into 1
            ' because 0 is what this function returns on failure.
            comando.CommandText = "SELECT ISNULL(MAX(CODCOBRANZA), 0) + 1 FROM COBRANZAS WITH (UPDLOCK, HOLDLOCK)"
            NroCobro = comando.ExecuteScalar()
            If NroCobro = 0 Then
                NroCobro = 1
            End If

            'inserta formas de cobro

            Dim bandera As Integer = 0
            ' Set to 1 the first time an installment is fully covered by what is left of a
            ' payment; nothing resets it during the call.
            Dim bandera2 As Integer = 0
            Dim act As Integer
            Dim actImp As Integer
            ' Main-currency amount of the current payment row still left to spread over
            ' installments.
            Dim SaldoMRecibo As Decimal


            ' With no payment rows, none of the detail tables are written, yet the transaction
            ' still commits and the new number is returned.
            If detFormaCobro.Rows.Count > 0 Then

                For act = 0 To detFormaCobro.Rows.Count - 1

                    ' Amounts arrive as text such as "1.234,50". Removing the points and then
                    ' turning the comma into a point gives "1234.50", which is sent as a string
                    ' parameter for the server to convert to the column's type.
                    Importe3 = detFormaCobro.Rows(act).Item("importe")

                    '_______________________VERIFICO SI YA EXISTE FPAGO EN LAS FORMAS DE COBRAR--------------------
                    sql = "select isnull(CODCOBRANZA,0) as existe from COBRANZAS " & _
                    "where CODCOBRANZA = @CodCobranza and MON_CODMONEDA = @CodMoneda and CODFORCOBRO = @CodForCobro AND CODEMPRESA = @CodEmpresa"
                    ' Looks for a row already written in this call for the same currency and
                    ' payment form. When one is found, the amount is added to it instead of
                    ' inserting, so two payment rows with equal CodMoneda and CodTipoCobro end up
                    ' as one COBRANZAS row.
                    comando.CommandText = sql
                    comando.Parameters.Clear()
                    comando.Parameters.AddWithValue("@CodCobranza", NroCobro)
                    comando.Parameters.AddWithValue("@CodMoneda", detFormaCobro.Rows(act).Item("CodMoneda"))
                    comando.Parameters.AddWithValue("@CodForCobro", detFormaCobro.Rows(act).Item("CodTipoCobro"))
                    comando.Parameters.AddWithValue("@CodEmpresa", CodEmpresa)
                    dr = comando.ExecuteReader
                    actImp = 0
                    Try
                        dr.Read()
                        ' When no row matches, Read returns False and reading the item raises; the
                        ' empty Catch leaves actImp at 0, which selects the insert. The reader is
                        ' closed in Finally so the next command on this connection can run.
                        If dr.Item("existe") = 0 Then
                            actImp = 0
                        Else
                            actImp = 1
                        End If

                    Catch
                    Finally

                        dr.Close()

                    End Try
                    '___________________________________________________________________
                    Importe3 = Importe3.Replace(".", "")
                    Importe3 = Importe3.Replace(",", ".")
                    ' Both exchange rates of the payment row go through the same rewriting;
                    ' Cotizacion1MR and Cotizacion2MR are stored exactly as passed in.
                    Cotizacion1 = detFormaCobro.Rows(act).Item("cotizacion1")
                    Cotizacion2 = detFormaCobro.Rows(act).Item("cotizacion2")
                    Cotizacion1 = Cotizacion1.Replace(".", "")
                    Cotizacion1 = Cotizacion1.Replace(",", ".")
                    Cotizacion2 = Cotizacion2.Replace(".", "")
                    Cotizacion2 = Cotizacion2.Replace(",", ".")


                    If actImp = 0 Then
                        sql = ""
                        ' IMPORTECOBRO and SALDOCOBRO both start at the same amount. MONEDARECIBO
                        ' gets the receipt currency argument, while MON_CODMONEDA and CODMONEDA
                        ' both get the row's own currency.
                        sql = "INSERT INTO COBRANZAS(CODCOBRANZA, " & _
                         "MON_CODMONEDA, CODFORCOBRO, CODCOMPROBANTE, NUMCOMPROBANTE, TIPCOBRO, " & _
                         " IMPORTECOBRO, SALDOCOBRO," & _
                         "FECHACOBRO, TOTALDESCUENTO, COTIZACION1, COTIZACION2, COTIZACION1MR, COTIZACION2MR, " & _
                         "CODCLIENTE, CODCOBRADOR, MONEDARECIBO, CODUSUARIO, CODEMPRESA, CODSUCURSAL, " & _
                         "CODMONEDA, FECGRA, VUELTOMR, FECHAPROCESO)" & _
                        "VALUES(@CodCobranza, @MonCodMoneda, @CodForCobro, @CodComprobante, @NumComprobante, @TipoCobro, " & _
                         "@Importe, @Importe, @FechaCobro, @TotalDescuento, @Cotizacion1, @Cotizacion2, @Cotizacion1MR, @Cotizacion2MR, " & _
                         "@CodCliente, @CodCobrador, @MonedaRecibo, @CodUsuario, @CodEmpresa, @CodSucursal, @CodMoneda, " & _
                         "GETDATE(), @Vuelto, @FechaProceso)"

                        comando.CommandText = sql
                        comando.Parameters.Clear()
                        comando.Parameters.AddWithValue("@CodCobranza", NroCobro)
                        comando.Parameters.AddWithValue("@MonCodMoneda", detFormaCobro.Rows(act).Item("CODMONEDA"))
                        comando.Parameters.AddWithValue("@CodForCobro", detFormaCobro.Rows(act).Item("CODTIPOCOBRO"))
                        comando.Parameters.AddWithValue("@CodComprobante", CodComprobante)
                        comando.Parameters.AddWithValue("@NumComprobante", NumComprobante)
                        comando.Parameters.AddWithValue("@TipoCobro", TipoCobro)
                        comando.Parameters.AddWithValue("@Importe", Importe3)
                        comando.Parameters.AddWithValue("@FechaCobro", FechaCobro)
                        comando.Parameters.AddWithValue("@TotalDescuento", TotalDescuento)
                        comando.Parameters.AddWithValue("@Cotizacion1", Cotizacion1)
                        comando.Parameters.AddWithValue("@Cotizacion2", Cotizacion2)
                        comando.Parameters.AddWithValue("@Cotizacion1MR", Cotizacion1MR)
                        comando.Parameters.AddWithValue("@Cotizacion2MR", Cotizacion2MR)
                        comando.Parameters.AddWithValue("@CodCliente", CodCliente)
                        comando.Parameters.AddWithValue("@CodCobrador", CodCobrador)
                        comando.Parameters.AddWithValue("@MonedaRecibo", CodMonedaCobro)
                        comando.Parameters.AddWithValue("@CodUsuario", CodUsuario)
                        comando.Parameters.AddWithValue("@CodEmpresa", CodEmpresa)
                        comando.Parameters.AddWithValue("@CodSucursal", CodSucursal)
                        comando.Parameters.AddWithValue("@CodMoneda", detFormaCobro.Rows(act).Item("CODMONEDA"))
                        comando.Parameters.AddWithValue("@Vuelto", Vuelto)
                        comando.Parameters.AddWithValue("@FechaProceso", FechaProceso)
                        comando.ExecuteNonQuery()
                    Else
                        sql = ""
                        ' Raises both the collected amount and the balance of the merged row,
                        ' keeping them in step.
                        sql = "UPDATE COBRANZAS SET IMPORTECOBRO = IMPORTECOBRO + @Importe, SALDOCOBRO = SALDOCOBRO + @Importe " & _
                         "WHERE CODCOBRANZA = @CodCobranza and MON_CODMONEDA = @CodMoneda and CODFORCOBRO = @CodForCobro AND CODEMPRESA = @CodEmpresa"
                        comando.CommandText = sql
                        comando.Parameters.Clear()
                        comando.Parameters.AddWithValue("@Importe", Importe3)
                        comando.Parameters.AddWithValue("@CodCobranza", NroCobro)
                        comando.Parameters.AddWithValue("@CodMoneda", detFormaCobro.Rows(act).Item("CodMoneda"))
                        comando.Parameters.AddWithValue("@CodForCobro", detFormaCobro.Rows(act).Item("CodTipoCobro"))
                        comando.Parameters.AddWithValue("@CodEmpresa", CodEmpresa)
                        comando.ExecuteNonQuery()
                    End If


                    'inserta facturas afectadas
                    If DetFactura.Rows.Count > 0 Then

                        ' importeMonedaPrincipal is this payment's amount in the main currency; it
                        ' is the budget spent on the installments below.
                        SaldoMRecibo = detFormaCobro.Rows(act).Item("importeMonedaPrincipal")
                        actualizaCant = detFormaCobro.Rows(act).Item("DecimalMonedaPrincipal")

                        ' When the previous payment row stopped because its money ran out, x
                        ' points one past the installment where that happened, and that
                        ' installment may still have a balance. Stepping back by one resumes
                        ' there. An installment it already paid in full now has Importe 0 and is
                        ' skipped by the check below.
                        If bandera <> 0 Then
                            If x > 0 Then
                                x = x - 1
                            End If
                        End If

                        ' Example with rate 1: payments of 100 and 50, installments A 80, B 70, C
                        ' 30. The first payment pays A's 80, puts 20 on B (leaving 50), then finds
                        ' 0 left at C, sets bandera and exits with x = 2. The second payment steps
                        ' back to B and pays its 50.
                        For z = x To DetFactura.Rows.Count - 1

                            ' Saved on every pass so that, whether the loop exits early or runs to
                            ' the end, the next payment row knows where to resume.
                            x = z

                            ' A zero remaining balance marks where this payment is used up; the
                            ' Else branch records that and leaves the loop.
                            If SaldoMRecibo > 0 Then

                                bandera = 0

                                codmoneda = DetFactura.Rows(z).Item("CODMONEDA")
                                cotizd = DetFactura.Rows(z).Item("COTIZACIONDEBITO")
                                importe = DetFactura.Rows(z).Item("Importe")
                                SaldoMonedaPrincipal = DetFactura.Rows(z).Item("SALDOMONEDAPRINCIPAL")
                                cuota = DetFactura.Rows(z).Item("CUOTA")
                                cotdia = DetFactura.Rows(z).Item("CotizacionDia")
                                cantdec = DetFactura.Rows(z).Item("CantidadDecimales")
                                ' Installments already paid off by an earlier payment row have
                                ' Importe 0 or less and get nothing.
                                If importe > 0 Then
                                    canimporM1 = importe
                                    ' Converts the installment's remaining amount from its own
                                    ' currency to the main currency with COTIZACIONDEBITO, rounded
                                    ' to CantidadDecimales.
                                    canimporM1 = Math.Round(canimporM1 * cotizd, cantdec)
                                    ' Either the payment covers the whole installment and keeps
                                    ' the rest for the next one, or the installment takes
                                    ' everything left, capped at the balance.
                                    If canimporM1 > SaldoMRecibo Then
                                        canimporM1 = SaldoMRecibo
                                        SaldoMRecibo = 0
                                    ElseIf canimporM1 <= SaldoMRecibo Then
                                        SaldoMRecibo = SaldoMRecibo - canimporM1
                                        bandera2 = 1
                                    End If

                                    ' Converts back into the installment's currency. Example:
                                    ' Importe 100 at COTIZACIONDEBITO 7000 with 2 decimals gives
                                    ' 700000. With only 500000 left it is capped to 500000 and the
                                    ' balance drops to 0. Then 500000 / 7000 rounds to 71.43,
                                    ' which is recorded as paid and leaves 28.57 on the row.
                                    ' canimporM and canimporM1 always get the same value here.
                                    canimporM = Math.Round(canimporM1 / cotizd, cantdec)
                                    canimporM1 = Math.Round(canimporM1 / cotizd, cantdec)
                                    ' Rounding out and back can make the converted amount exceed
                                    ' Importe; the paid amount is then clamped to Importe so the
                                    ' row does not go below zero.
                                    If bandera2 = 1 Then
                                        If importe < canimporM Then
                                            canimporM = importe
                                            canimporM1 = importe
                                        End If
                                    End If

                                    Dim canimp1 As String
                                    Dim canimp2 As String
                                    ' The Decimal is written in es-PY (formato), with a "," decimal
                                    ' mark and no grouping, whatever the current culture; the two
                                    ' replacements then turn 60,5 into "60.5".
                                    canimp1 = canimporM1.ToString(formato)
                                    canimp2 = canimporM.ToString(formato)
                                    canimp1 = canimp1.Replace(".", "")
                                    canimp1 = canimp1.Replace(",", ".")
                                    canimp2 = canimp2.Replace(".", "")
                                    canimp2 = canimp2.Replace(",", ".")

                                    ' CodPagare 0 means an ordinary sale installment booked
                                    ' against FACTURACOBRAR. Any other value marks a
                                    ' promissory-note installment, which is booked in
                                    ' FACTURAAFECTADA2, PAGARECUOTAS and PAGARE instead.
                                    If DetFactura.Rows(z).Item("CodPagare") = 0 Then

                                        'OBTENGO EL NRO DE MAX CODAFECTADA
                                        sql = ""
                                        ' The next CODAFECTADA is read as the table's maximum plus
                                        ' one, inside the same transaction, right before the
                                        ' insert that uses it.
                                        sql = "SELECT MAX(CODAFECTADA)AS MAXAFECTADA FROM FACTURAAFECTADA"
                                        comando.CommandText = sql
                                        comando.Parameters.Clear()
                                        dr = comando.ExecuteReader
                                        Try
                                            dr.Read()
                                            MaxAfectada = dr.Item("MAXAFECTADA") + 1
                                        Catch
                                        Finally
                                            dr.Close()
                                            ' If the read raises, the empty Catch leaves
                                            ' MaxAfectada as it was; a value still 0 at this point
                                            ' becomes 1.
                                            If MaxAfectada = 0 Then
                                                MaxAfectada = 1
                                            End If
                                        End Try


                                        sql = ""
                                        ' Links the receipt, the payment's currency and its form
                                        ' to the sale installment, with the amount paid expressed
                                        ' in the installment's currency.
                                        sql = "INSERT INTO FACTURAAFECTADA(CODAFECTADA, CODCOBRANZA, " & _
                                        "CODVENTA, CODNUMEROCUOTA, CODMONEDA, CODFORCOBRO, IMPORTE, CODUSUARIO, CODEMPRESA, FECGRA) " & _
                                        "VALUES(@CodAfectada, @CodCobranza, @CodVenta, @Cuota, @CodMoneda, @CodForCobro, " & _
                                        "@Importe, @CodUsuario, @CodEmpresa, Getdate())"
                                        comando.CommandText = sql
                                        comando.Parameters.Clear()
                                        comando.Parameters.AddWithValue("@CodAfectada", MaxAfectada)
                                        comando.Parameters.AddWithValue("@CodCobranza", NroCobro)
                                        comando.Parameters.AddWithValue("@CodVenta", DetFactura.Rows(z).Item("Codventa"))
                                        comando.Parameters.AddWithValue("@Cuota", DetFactura.Rows(z).Item("Cuota"))
                                        comando.Parameters.AddWithValue("@CodMoneda", detFormaCobro.Rows(act).Item("CodMoneda"))
                                        comando.Parameters.AddWithValue("@CodForCobro", detFormaCobro.Rows(act).Item("CodTipoCobro"))
                                        comando.Parameters.AddWithValue("@Importe", canimp1)
                                        comando.Parameters.AddWithValue("@CodUsuario", CodUsuario)
                                        comando.Parameters.AddWithValue("@CodEmpresa", CodEmpresa)
                                        comando.ExecuteNonQuery()

                                        sql = ""
                                        ' Lowers the installment's outstanding balance in the
                                        ' database by the same amount.
                                        sql = "UPDATE FACTURACOBRAR SET " & _
                                     "SALDOCUOTA = SALDOCUOTA- @Importe " & _
                                     "WHERE CODVENTA = @CodVenta " & _
                                     "AND CODNUMEROCUOTA = @Cuota"

                                        comando.CommandText = sql
                                        comando.Parameters.Clear()
                                        comando.Parameters.AddWithValue("@Importe", canimp2)
                                        comando.Parameters.AddWithValue("@CodVenta", DetFactura.Rows(z).Item("Codventa"))
                                        comando.Parameters.AddWithValue("@Cuota", DetFactura.Rows(z).Item("Cuota"))
                                        comando.ExecuteNonQuery()
                                        ' DetFactura is the caller's table and is changed here.
                                        ' The lowered Importe is what the next payment row sees,
                                        ' which is how several payments share the same
                                        ' installments.
                                        DetFactura.Rows(z).Item("Importe") = DetFactura.Rows(z).Item("Importe") - canimporM

                                    Else

                                        'SI ES UN PAGARE

                                        sql = ""
                                        ' Same maximum-plus-one numbering as for FACTURAAFECTADA,
                                        ' on its own counter CODAFECTADA2.
                                        sql = "SELECT MAX(CODAFECTADA2)AS MAXAFECTADA FROM FACTURAAFECTADA2"
                                        comando.CommandText = sql
                                        comando.Parameters.Clear()
                                        dr = comando.ExecuteReader
                                        Try
                                            dr.Read()
                                            MaxAfectada = dr.Item("MAXAFECTADA") + 1
                                        Catch
                                        Finally
                                            dr.Close()
                                            If MaxAfectada = 0 Then
                                                MaxAfectada = 1
                                            End If
                                        End Try


                                        sql = ""
                                        ' Records the promissory note and its installment number
                                        ' in place of a sale and quota, with the same amount,
                                        ' currency and form.
                                        sql = "INSERT INTO FACTURAAFECTADA2(CODAFECTADA2, CODCOBRANZA, " & _
                                        "CODPAGARE, NUMEROCUOTA, CODMONEDA, CODFORCOBRO, IMPORTE, CODUSUARIO, CODEMPRESA, FECGRA) " & _
                                        "VALUES(@CodAfectada, @CodCobranza, @CodPagare, @Cuota, @CodMoneda, @CodForCobro, " & _
                                        "@Importe, @CodUsuario, @CodEmpresa, Getdate())"
                                        comando.CommandText = sql
                                        comando.Parameters.Clear()
                                        comando.Parameters.AddWithValue("@CodAfectada", MaxAfectada)
                                        comando.Parameters.AddWithValue("@CodCobranza", NroCobro)
                                        comando.Parameters.AddWithValue("@CodPagare", DetFactura.Rows(z).Item("CodPagare"))
                                        comando.Parameters.AddWithValue("@Cuota", DetFactura.Rows(z).Item("Cuota"))
                                        comando.Parameters.AddWithValue("@CodMoneda", detFormaCobro.Rows(act).Item("CodMoneda"))
                                        comando.Parameters.AddWithValue("@CodForCobro", detFormaCobro.Rows(act).Item("CodTipoCobro"))
                                        comando.Parameters.AddWithValue("@Importe", canimp1)
                                        comando.Parameters.AddWithValue("@CodUsuario", CodUsuario)
                                        comando.Parameters.AddWithValue("@CodEmpresa", CodEmpresa)
                                        comando.ExecuteNonQuery()

                                        sql = ""
                                        ' Both the installment balance and the note's total
                                        ' balance are reduced by the same amount.
                                        sql = "UPDATE PAGARECUOTAS SET " & _
                                     "SALDO = SALDO- @Importe " & _
                                     "WHERE CODPAGARE = @CodPagare " & _
                                     "AND NUMEROCUOTA = @Cuota"

                                        comando.CommandText = sql
                                        comando.Parameters.Clear()
                                        comando.Parameters.AddWithValue("@Importe", canimp2)
                                        comando.Parameters.AddWithValue("@CodPagare", DetFactura.Rows(z).Item("CodPagare"))
                                        comando.Parameters.AddWithValue("@Cuota", DetFactura.Rows(z).Item("Cuota"))
                                        comando.ExecuteNonQuery()

                                        sql = ""
                                        sql = "UPDATE PAGARE SET " & _
                                     "SALDOPAGARE = SALDOPAGARE- @Importe " & _
                                     "WHERE CODPAGARE = @CodPagare"

                                        comando.CommandText = sql
                                        comando.Parameters.Clear()
                                        comando.Parameters.AddWithValue("@Importe", canimp2)
                                        comando.Parameters.AddWithValue("@CodPagare", DetFactura.Rows(z).Item("CodPagare"))
                                        comando.ExecuteNonQuery()

                                        ' Same in-memory reduction as for a sale installment, so
                                        ' the next payment row sees what is still owed.
                                        DetFactura.Rows(z).Item("Importe") = DetFactura.Rows(z).Item("Importe") - canimporM


                                    End If
                                End If


                            Else
                                ' bandera tells the next payment row to step x back one, since the
                                ' installment where this payment ran out may still have a balance.
                                bandera = 1
                                Exit For
                            End If
                        Next z
                    End If
                Next act


                'inserta cheques

                If DetCheque.Rows.Count > 0 Then


                    'BUSCO EL CODIGO DE ESTADO PENDIENTE 
                    CodestadoPendiente = sentfuncion.Validar_Tabla("CODESTADO", "ESTADOCHEQUE", "NUMESTADO", "0", CStr(CodEmpresa))


                    ' Every cheque is stored with the same CODESTADO found above and the receipt's
                    ' number; COB_CODMONEDA and CODMONEDA both get the row's codmoneda.
                    For count3 = 0 To DetCheque.Rows.Count - 1

                        ' Same text rewriting as for payment rows. The two rates only go through
                        ' Funcion.Cadenas.Reemplazar with "," and ".", with no points removed
                        ' first.
                        Importe3 = DetCheque.Rows(count3).Item("importe")
                        Importe3 = Importe3.Replace(".", "")
                        Importe3 = Importe3.Replace(",", ".")

                        Cotizacion1 = DetCheque.Rows(count3).Item("cotizacion1")
                        Cotizacion2 = DetCheque.Rows(count3).Item("cotizacion2")

                        sql = ""
                        sql = "INSERT INTO CHEQUERECIBIDO(CODCOBRANZA, CODSUCURSAL, " & _
                              "CODESTADO, CODUSUARIO, CODEMPRESA, COB_CODMONEDA, CODFORCOBRO, NUMCHEQUE, " & _
                              "CODMONEDA, CODBANCO, FECHAVCTO, IMPORTE, " & _
                              "COTIZACION1, COTIZACION2, LIBRADOR, FECGRA) " & _
                              "VALUES (@CodCobranza, @CodSucursal, @CodEstado, @CodUsuario, @CodEmpresa, @CobCodMoneda, " & _
                              "@CodForCobro, @NumCheque, @CodMoneda, @CodBanco, @FechaVcto, @Importe, @Cotizacion1, " & _
                              "@Cotizacion2, @Librador, Getdate() )"

                        comando.CommandText = sql
                        comando.Parameters.Clear()
                        comando.Parameters.AddWithValue("@CodCobranza", NroCobro)
                        comando.Parameters.AddWithValue("@CodSucursal", CodSucursal)
                        comando.Parameters.AddWithValue("@CodEstado", CodestadoPendiente)
                        comando.Parameters.AddWithValue("@CodUsuario", CodUsuario)
                        comando.Parameters.AddWithValue("@CodEmpresa", CodEmpresa)
                        comando.Parameters.AddWithValue("@CobCodMoneda", DetCheque.Rows(count3).Item("codmoneda"))
                        comando.Parameters.AddWithValue("@CodForCobro", DetCheque.Rows(count3).Item("codTipoFP"))
                        comando.Parameters.AddWithValue("@NumCheque", DetCheque.Rows(count3).Item("numerocheque"))
                        comando.Parameters.AddWithValue("@CodMoneda", DetCheque.Rows(count3).Item("codmoneda"))
                        comando.Parameters.AddWithValue("@CodBanco", DetCheque.Rows(count3).Item("codbanco"))
                        comando.Parameters.AddWithValue("@FechaVcto", DetCheque.Rows(count3).Item("Vencimiento"))
                        comando.Parameters.AddWithValue("@Importe", Importe3)
                        comando.Parameters.AddWithValue("@Cotizacion1", Funcion.Cadenas.Reemplazar(Cotizacion1, ",", "."))
                        comando.Parameters.AddWithValue("@Cotizacion2", Funcion.Cadenas.Reemplazar(Cotizacion2, ",", "."))
                        comando.Parameters.AddWithValue("@Librador", DetCheque.Rows(count3).Item("librador"))
                        comando.ExecuteNonQuery()

                    Next
                End If

                'inserta tarjetas
                If DetTarjeta.Rows.Count > 0 Then
                    ' Every card row is written with ESTADO 0, and both CODMONEDA and CODMONEDATAR
                    ' take the row's codmoneda.
                    estadoTarjeta = 0
                    For count2 = 0 To DetTarjeta.Rows.Count - 1
                        importe4 = DetTarjeta.Rows(count2).Item("importe")
                        importe4 = importe4.Replace(".", "")
                        importe4 = importe4.Replace(",", ".")

                        Cotizacion3 = DetTarjeta.Rows(count2).Item("cotizacion1")
                        Cotizacion4 = DetTarjeta.Rows(count2).Item("cotizacion2")

                        sql = ""
                        sql = "INSERT INTO TARJETA(CODCOBRANZA, ESTADO, CODMONEDA, CODFORCOBRO," & _
                            "CODTARJETA, NUMTARJETA, CODMONEDATAR, IMPORTE, COTIZACION1, COTIZACION2) VALUES (" & _
                            "@CodCobranza, @Estado, @CodMoneda, @CodForCobro, @CodTarjeta, @NumTarjeta, " & _
                            "@CodMonedaTar, @Importe, @Cotizacion1, @Cotizacion2)"
                        comando.CommandText = sql
                        comando.Parameters.Clear()
                        comando.Parameters.AddWithValue("@CodCobranza", NroCobro)
                        comando.Parameters.AddWithValue("@Estado", estadoTarjeta)
                        comando.Parameters.AddWithValue("@CodMoneda", DetTarjeta.Rows(count2).Item("codmoneda"))
                        comando.Parameters.AddWithValue("@CodForCobro", DetTarjeta.Rows(count2).Item("codTipoFP"))
                        comando.Parameters.AddWithValue("@CodTarjeta", DetTarjeta.Rows(count2).Item("codTarjeta"))
                        comando.Parameters.AddWithValue("@NumTarjeta", DetTarjeta.Rows(count2).Item("numeroTarjeta"))
                        comando.Parameters.AddWithValue("@CodMonedaTar", DetTarjeta.Rows(count2).Item("codmoneda"))
                        comando.Parameters.AddWithValue("@Importe", importe4)
                        comando.Parameters.AddWithValue("@Cotizacion1", Funcion.Cadenas.Reemplazar(Cotizacion3, ",", "."))
                        comando.Parameters.AddWithValue("@Cotizacion2", Funcion.Cadenas.Reemplazar(Cotizacion4, ",", "."))
                        comando.ExecuteNonQuery()

                    Next
                End If

                'inserta notas de credito
                If DetNCredito.Rows.Count > 0 Then
                    ' Credit notes follow the same pattern as cards: ESTADO 0, one currency column
                    ' repeated, and the amount rewritten to point-decimal text.
                    estadoNota = 0
                    For count4 = 0 To DetNCredito.Rows.Count - 1
                        importe5 = DetNCredito.Rows(count4).Item("importe")
                        importe5 = importe5.Replace(".", "")
                        importe5 = importe5.Replace(",", ".")

                        Cotizacion5 = DetNCredito.Rows(count4).Item("cotizacion1")
                        Cotizacion6 = DetNCredito.Rows(count4).Item("cotizacion2")

                        sql = ""
                        sql = "INSERT INTO NOTACREDITO(CODCOBRANZA, ESTADO, CODMONEDA, CODFORCOBRO," & _
                        "CODCOMPROBANTE, NUMNOTACREDITO, CODMONEDANC, IMPORTE, COTIZACION1, COTIZACION2) VALUES (" & _
                        "@CodCobranza, @Estado, @CodMoneda, @CodForCobro, @CodComprobante, @NumNotaCredito, " & _
                        "@CodMonedaNC, @Importe, @Cotizacion1, @Cotizacion2)"
                        comando.CommandText = sql
                        comando.Parameters.Clear()
                        comando.Parameters.AddWithValue("@CodCobranza", NroCobro)
                        comando.Parameters.AddWithValue("@Estado", estadoNota)
                        comando.Parameters.AddWithValue("@CodMoneda", DetNCredito.Rows(count4).Item("codmoneda"))
                        comando.Parameters.AddWithValue("@CodForCobro", DetNCredito.Rows(count4).Item("codTipoFP"))
                        comando.Parameters.AddWithValue("@CodComprobante", DetNCredito.Rows(count4).Item("codTipCom"))
                        comando.Parameters.AddWithValue("@NumNotaCredito", DetNCredito.Rows(count4).Item("NroCredito"))
                        comando.Parameters.AddWithValue("@CodMonedaNC", DetNCredito.Rows(count4).Item("codmoneda"))
                        comando.Parameters.AddWithValue("@Importe", importe5)
                        comando.Parameters.AddWithValue("@Cotizacion1", Funcion.Cadenas.Reemplazar(Cotizacion5, ",", "."))
                        comando.Parameters.AddWithValue("@Cotizacion2", Funcion.Cadenas.Reemplazar(Cotizacion6, ",", "."))
                        comando.ExecuteNonQuery()

                    Next
                End If


                'inserta definidos
                If DetDefinido.Rows.Count > 0 Then

                    For count5 = 0 To DetDefinido.Rows.Count - 1
                        ImporteDefinido = DetDefinido.Rows(count5).Item("importe")
                        ImporteDefinido = ImporteDefinido.Replace(".", "")
                        ImporteDefinido = ImporteDefinido.Replace(",", ".")

                        CotizacionMR1 = DetDefinido.Rows(count5).Item("cotizacion1")
                        CotizacionMR2 = DetDefinido.Rows(count5).Item("cotizacion2")

                        'OBTENGO EL NRO MAX ID Definido
                        sql = ""
                        ' CODDEFINIDO is numbered per row as the table maximum plus one; if the
                        ' read raises, the Finally still turns a 0 into 1.
                        sql = "SELECT MAX(CODDEFINIDO)AS MAXDEFINIDO FROM DEFINIDOS"
                        comando.CommandText = sql
                        comando.Parameters.Clear()
                        dr = comando.ExecuteReader
                        Try
                            dr.Read()
                            MaxIdDefinido = dr.Item("MAXDEFINIDO") + 1
                        Catch
                        Finally
                            dr.Close()
                            If MaxIdDefinido = 0 Then
                                MaxIdDefinido = 1
                            End If
                        End Try

                        sql = ""
                        ' Stores the row's currency, payment form and DesDefinido text under the
                        ' receipt number.
                        sql = "INSERT INTO DEFINIDOS(CODDEFINIDO , CODCOBRANZA, " & _
                        "CODMONEDA, CODFORCOBRO, " & _
                            "DESDEFINIDO) VALUES (@CodDefinido, @CodCobranza, @CodMoneda, @CodForCobro, @DesDefinido)"
                        comando.CommandText = sql
                        comando.Parameters.Clear()
                        comando.Parameters.AddWithValue("@CodDefinido", MaxIdDefinido)
                        comando.Parameters.AddWithValue("@CodCobranza", NroCobro)
                        comando.Parameters.AddWithValue("@CodMoneda", DetDefinido.Rows(count5).Item("codmoneda"))
                        comando.Parameters.AddWithValue("@CodForCobro", DetDefinido.Rows(count5).Item("codTipoFP"))
                        comando.Parameters.AddWithValue("@DesDefinido", DetDefinido.Rows(count5).Item("DesDefinido"))
                        comando.ExecuteNonQuery()

                    Next

                End If

            End If

            'fin

            tr.Commit()

            ' Set only after Commit returns, so a nonzero result always means the receipt was
            ' saved.
            CodCobranza = NroCobro

        Catch ex As Exception
            Try
                ' Undoes every statement of this call, which also releases the lock taken when the
                ' receipt number was read.
                tr.Rollback("GeneraCobro")
            Catch exSql As SqlException
                ' If Rollback itself fails with a SqlException while the transaction still has its
                ' connection, that error is shown and 0 is returned at once; the Finally below
                ' still closes the connection. Otherwise the original error is shown. An exception
                ' of another type from Rollback leaves the function.
                If Not tr.Connection Is Nothing Then
                    MsgBox("Error" & vbCrLf & exSql.Message)
                    CodCobranza = 0
                    Return CodCobranza
                End If
            End Try
            ' The user sees the error in a message box, and the caller only gets 0.
            MsgBox("Error" & vbCrLf & ex.Message)
            CodCobranza = 0

        Finally

            ' Runs on success and failure alike, closing the connection and then handing it to
            ' ser.Cerrar.
            cnn.Close()
            ser.Cerrar(cnn)
        End Try
        Return CodCobranza

    End Function


#End Region

#End Region

End Class
