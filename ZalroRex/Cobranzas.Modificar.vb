' Applies a receipt's payment forms to a client's pending invoice installments and promissory-note
' installments, all inside one SQL transaction. Modificar walks the payment-form rows in order.
' For each one, it spends that form's balance on the DetFactura rows, starting where the previous
' form stopped, so one form can settle several installments and one installment can be split
' across forms. Each application lowers the form's balance in COBRANZAS, inserts an
' affected-document row, lowers the installment balance and writes an APLICACIONRECIBO row; every
' APLICACIONRECIBO row from one call gets the same application number. Any exception rolls the
' whole call back, is shown in a message box and makes the function return False.
Imports System.Data.SqlClient
Partial Public Class Cobranzas

    ''' <summary>
    ''' Returns True only after the commit. DetFactura is a reference type, so the decrements made
    ''' to its Importe column while applying payments are also seen by the caller's table.
    ''' </summary>
    Public Function Modificar(ByVal CodCobranza As Long, _
                              ByVal CodUsuario As Long, _
                              ByVal CodSucursal As Long, _
                              ByVal CodEmpresa As Long, _
                              ByVal CodComprobante As Long, _
                              ByVal NumComprobante As String, _
                              ByVal TipoCobro As String, _
                              ByVal FechaCobro As String, _
                              ByVal TotalDescuento As Decimal, _
                              ByVal CodMonedaCobro As Long, _
                              ByVal Cotizacion1MR As String, _
                              ByVal Cotizacion2MR As String, _
                              ByVal CodCliente As Long, _
                              ByVal CodCobrador As Long, _
                              ByVal detFormaCobro As DataTable, _
                              ByVal DetFactura As DataTable, _
                              ByVal DetCheque As DataTable, _
                              ByVal DetTarjeta As DataTable, _
                              ByVal DetNCredito As DataTable, _
                              ByVal DetDefinido As DataTable, _
                              ByVal canDecimalRecibo As Integer, _
                              ByVal Vuelto As Decimal) As Boolean
        cnn = New SqlConnection
        ' BeginTransaction below needs an open connection, so ser.Abrir must hand back one that is
        ' already open.
        cnn = ser.Abrir()
        Dim cmd As SqlCommand = cnn.CreateCommand()
        Dim trans As SqlTransaction
        ' The name given here is passed again to Rollback in the Catch block.
        trans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "GeneraCobro")
        cmd.Connection = cnn
        ' Every statement in this method runs through cmd. SqlClient rejects a command on a
        ' connection with a pending transaction unless the command carries that transaction.
        cmd.Transaction = trans
        Dim CodAplicacion As Long
        
        Try
            ' Read inside the transaction, locking APLICACIONRECIBO until the commit, so an application
            ' saved at the same time waits and takes the following number.
            cmd.CommandText = "SELECT ISNULL(MAX(CODAPLICACION), 0) + 1 FROM APLICACIONRECIBO WITH (UPDLOCK, HOLDLOCK)"
            ' ExecuteScalar returns an Object that is converted implicitly to Long. ISNULL makes
            ' an empty table yield 1. The same number is written into every APLICACIONRECIBO row
            ' of this call.
            CodAplicacion = cmd.ExecuteScalar()
            If CodAplicacion = 0 Then
                CodAplicacion = 1
            End If

            Dim cuotaCompleta As Integer
            Dim defCodMonedaFactura As Long
            Dim CotizacionDebito As Decimal
            Dim IMP As Decimal
            Dim Cotizacion1 As Decimal
            Dim Cotizacion2 As Decimal
            Dim Cotizacion1hoy As String
            Dim Cotizacion2hoy As String
            Dim codApli As Integer
            Dim ImporteFCobrar As Decimal
            Dim CotizacionDia As Decimal

            Dim CodAfectada As Long
            Dim ImporteFC As Decimal
            Dim ImpDesc As Decimal
            Dim ImporteOriginal As Decimal
            Dim Impaux As Decimal
            Dim ImporteMoneda As Decimal
            Dim ImpMonPaux As Decimal
            Dim StrImporte As String
            Dim Cotizacion1recibohoy As String
            Dim Cotizacion2recibohoy As String
            Dim CuotaPagare As Long
            Dim CanDecimal As Integer
            Dim CanDecimalFactura As Integer
            Dim DecimalMonedaFC As Integer
            Dim Bandera As Integer

            Dim I As Integer

            Dim indiceFC As Integer
            Dim indiceDFC As Integer
            Dim sw As Integer


            ' These values carry state from one payment form to the next. indiceFC is the
            ' DetFactura row where the next form resumes, and sw is 1 when the previous form ran
            ' out of balance before reaching the end of the invoices.
            indiceFC = 0
            sw = 0
            indiceDFC = 0
            Bandera = 0

            ' With no payment-form rows nothing is written, and the empty transaction still
            ' commits and returns True.
            If detFormaCobro.Rows.Count > 0 Then
                For k As Integer = 0 To detFormaCobro.Rows.Count - 1
                    '########################################################################
                    'Cargamos la Cotizaciones; Nro Moneda por el cual se desea cobrar, Cantidad de Decimales
                    StrImporte = detFormaCobro.Rows(k).Item("importe")
                    StrImporte = StrImporte.Replace(".", "")
                    StrImporte = StrImporte.Replace(",", ".")
                    Cotizacion1 = detFormaCobro.Rows(k).Item("cotizacion1")
                    Cotizacion2 = detFormaCobro.Rows(k).Item("cotizacion2")
                    Cotizacion1hoy = detFormaCobro.Rows(k).Item("cotizacion1hoy")
                    Cotizacion2hoy = detFormaCobro.Rows(k).Item("cotizacion2hoy")
                    Cotizacion1recibohoy = detFormaCobro.Rows(k).Item("cotizacion1recibohoy")
                    Cotizacion2recibohoy = detFormaCobro.Rows(k).Item("cotizacion2recibohoy")
                    ' CanDecimal is the rounding precision for amounts in the payment's own
                    ' currency (ImpMonPaux below).
                    CanDecimal = detFormaCobro.Rows(k).Item("CantidadDecimales")
                    ' Each rate string is turned from comma-decimal into dot-decimal form for
                    ' ValorNumerico, e.g. "7.250,50" becomes "7250.50". Without this step, the
                    ' invariant-culture parse would fail or give a wrong value.
                    Cotizacion1hoy = Cotizacion1hoy.Replace(".", "")
                    Cotizacion1hoy = Cotizacion1hoy.Replace(",", ".")
                    Cotizacion2hoy = Cotizacion2hoy.Replace(".", "")
                    Cotizacion2hoy = Cotizacion2hoy.Replace(",", ".")
                    Cotizacion1recibohoy = Cotizacion1recibohoy.Replace(".", "")
                    Cotizacion1recibohoy = Cotizacion1recibohoy.Replace(",", ".")
                    Cotizacion2recibohoy = Cotizacion2recibohoy.Replace(".", "")
                    Cotizacion2recibohoy = Cotizacion2recibohoy.Replace(",", ".")
                    '########################################################################

                    sql = ""

                    ' Without invoice rows the loop still runs, but it writes nothing.
                    If DetFactura.Rows.Count > 0 Then
                        'Esto depende de las cuentas a cobrar
                        'saldo de la factura contado
                        ImporteFC = detFormaCobro.Rows(k).Item("SaldoFC")
                        DecimalMonedaFC = detFormaCobro.Rows(k).Item("DecimalMonedaPrincipal")

                        ' Resume rule: if the previous form stopped at row i because its balance
                        ' hit zero, this form restarts at i-1. That row may still hold a remaining
                        ' Importe from a partial payment. If the row was fully paid, its Importe
                        ' is now zero or less, and the Impaux check skips it.
                        If sw <> 0 Then
                            If indiceFC > 0 Then
                                indiceFC = indiceFC - 1
                            End If
                        End If

                        ' Ends the whole payment-form loop once the invoice index has reached the
                        ' end of DetFactura.
                        If indiceFC = DetFactura.Rows.Count Then
                            Exit For
                        End If


                        For i = indiceFC To DetFactura.Rows.Count - 1

                            indiceFC = i

                            ' When the form's balance is used up, control goes to the Else branch,
                            ' which marks the stop and leaves indiceFC on this row.
                            If ImporteFC > 0 Then
                                sw = 0
                                'saldo de la factura a cobrar
                                defCodMonedaFactura = DetFactura.Rows(i).Item("CODMONEDA")
                                CotizacionDebito = DetFactura.Rows(i).Item("COTIZACIONDEBITO")
                                ' Impaux is the installment's remaining amount in the invoice
                                ' currency. It is kept current by the in-memory decrements further
                                ' down.
                                Impaux = DetFactura.Rows(i).Item("Importe")
                                ImporteFCobrar = DetFactura.Rows(i).Item("SALDOMONEDAPRINCIPAL")
                                CuotaPagare = DetFactura.Rows(i).Item("CUOTA")
                                CotizacionDia = DetFactura.Rows(i).Item("CotizacionDia")
                                CanDecimalFactura = DetFactura.Rows(i).Item("CantidadDecimales")


                                ' Rows with nothing left, including rows settled earlier in this
                                ' same call, are skipped without stopping the loop.
                                If Impaux > 0 Then
                                    'de la forma cobro saco el saldo y paso la moneda, precio de debido al cambio original
                                    ImporteOriginal = Impaux
                                    ' Converts the remaining installment to the main currency. For
                                    ' example, Impaux 100 at CotizacionDebito 7000 with 2 decimals
                                    ' gives 700000.
                                    ImporteOriginal = Math.Round(ImporteOriginal * CotizacionDebito, CanDecimalFactura)

                                    ' Caps the payment at what the form still has. With 700000
                                    ' owed and ImporteFC 500000, only 500000 is applied and the
                                    ' form is emptied. Otherwise the whole installment is paid and
                                    ' the leftover stays in ImporteFC for the next row.
                                    If ImporteOriginal > ImporteFC Then
                                        ImporteOriginal = ImporteFC
                                        ImporteFC = 0
                                    Else
                                        If ImporteOriginal <= ImporteFC Then
                                            ImporteFC = ImporteFC - ImporteOriginal
                                            cuotaCompleta = 1
                                        End If
                                    End If
                                    ImpDesc = ImporteOriginal
                                    ' Converts the applied main-currency amount into the payment's
                                    ' currency. This value is taken off SALDOCOBRO and stored as
                                    ' IMPMONCOBRO. A Cotizacion1 of zero throws here and rolls
                                    ' everything back.
                                    ImpMonPaux = Math.Round(ImporteOriginal / Cotizacion1, CanDecimal)
                                    ' Converts back to the invoice currency for the installment
                                    ' balance. Continuing the example, 500000 / 7000 rounded to 2
                                    ' decimals is 71.43, leaving 28.57 owed on the row.
                                    ImporteMoneda = Math.Round(ImporteOriginal / CotizacionDebito, CanDecimalFactura)
                                    ' From here on ImporteOriginal holds the same invoice-currency
                                    ' value as ImporteMoneda; the main-currency figure is no
                                    ' longer kept in it.
                                    ImporteOriginal = Math.Round(ImporteOriginal / CotizacionDebito, CanDecimalFactura)
                                    ' Two roundings (multiply, then divide) can return slightly
                                    ' more than Impaux. When cuotaCompleta is set, both amounts
                                    ' are held at Impaux so the installment balance does not drop
                                    ' below zero.
                                    If cuotaCompleta = 1 Then
                                        If Impaux < ImporteMoneda Then
                                            ImporteMoneda = Impaux
                                            ImporteOriginal = Impaux
                                        End If
                                    End If

                                    ' formato is a class-level format defined outside this method;
                                    ' the existing comment below relies on it producing comma
                                    ' decimals.
                                    Dim strImportefCobrar As String = ImporteOriginal.ToString(formato)
                                    Dim strImporteMon As String = ImporteMoneda.ToString(formato)
                                    Dim strImpMonPaux As String = ImpMonPaux.ToString(formato)
                                    ' The amounts are written in es-PY (formato), with a comma
                                    ' decimal mark and no group separators, whatever the current
                                    ' culture; 1234,5 then becomes 1234.5, which is the form SQL
                                    ' Server reads.
                                    strImportefCobrar = strImportefCobrar.Replace(".", "")
                                    strImportefCobrar = strImportefCobrar.Replace(",", ".")
                                    strImporteMon = strImporteMon.Replace(".", "")
                                    strImporteMon = strImporteMon.Replace(",", ".")
                                    strImpMonPaux = strImpMonPaux.Replace(".", "")
                                    strImpMonPaux = strImpMonPaux.Replace(",", ".")
                                    sql = ""
                                    ' Lowers the balance of this payment form's row in COBRANZAS,
                                    ' matched by collection, company, currency and payment type.
                                    ' The amount is concatenated as dot-decimal text, and the
                                    ' currency and payment type go in as parameters.
                                    sql = "UPDATE COBRANZAS SET SALDOCOBRO = SALDOCOBRO - " & strImpMonPaux & " WHERE CODCOBRANZA = " & CodCobranza & " and MON_CODMONEDA = @CodMoneda and CODFORCOBRO = @CodForCobro AND CODEMPRESA = " & CodEmpresa & ""
                                    ' The command is reused for every statement, so the parameters
                                    ' are cleared first and each statement carries only its own
                                    ' values.
                                    cmd.Parameters.Clear()
                                    cmd.Parameters.AddWithValue("@CodMoneda", detFormaCobro.Rows(k).Item("CodMoneda"))
                                    cmd.Parameters.AddWithValue("@CodForCobro", detFormaCobro.Rows(k).Item("CodTipoCobro"))
                                    cmd.CommandText = sql
                                    cmd.ExecuteNonQuery()
                                    cmd.Parameters.Clear()

                                    ' A CodPagare of 0 marks an invoice installment
                                    ' (FACTURAAFECTADA/FACTURACOBRAR). Any other value goes to the
                                    ' promissory-note tables
                                    ' (FACTURAAFECTADA2/PAGARECUOTAS/PAGARE).
                                    If DetFactura.Rows(i).Item("CodPagare") = 0 Then
                                        'Actualizamos el codigo correspondiente en la tabla Facturaafectada
                                        sql = ""
                                        sql = "SELECT MAX(CODAFECTADA)AS MAXAFECTADA FROM FACTURAAFECTADA"
                                        cmd.CommandText = sql
                                        ' dr is a class-level reader. It is closed in the Finally
                                        ' below because the next ExecuteNonQuery on this
                                        ' connection cannot run while a reader is still open.
                                        dr = cmd.ExecuteReader
                                        Try
                                            Me.dr.Read()
                                            ' On an empty table MAX returns NULL, and adding 1 to
                                            ' DBNull throws. The empty Catch swallows that, and
                                            ' CodAfectada keeps its previous value.
                                            CodAfectada = dr("MAXAFECTADA") + 1
                                        Catch
                                        Finally
                                            Me.dr.Close()
                                            ' Only a value still at 0 (nothing assigned yet in
                                            ' this call) is turned into 1.
                                            If CodAfectada = 0 Then
                                                CodAfectada = 1
                                            End If
                                        End Try

                                        sql = ""
                                        ' The IMPORTE written here is strImportefCobrar, which
                                        ' after the division above is in the invoice's currency.
                                        sql = "INSERT INTO FACTURAAFECTADA(CODAFECTADA, CODCOBRANZA, CODVENTA, CODNUMEROCUOTA, CODMONEDA, CODFORCOBRO, IMPORTE, CODUSUARIO, CODEMPRESA, FECGRA) VALUES(" & CodAfectada & ", " & CodCobranza & ", @CodVenta, @CodNumCuota, @CodMoneda, @CodForCobro, " & strImportefCobrar & ", " & CodUsuario & ", " & CodEmpresa & ", Getdate())"
                                        cmd.Parameters.Clear()
                                        cmd.Parameters.AddWithValue("@CodVenta", DetFactura.Rows(i).Item("Codventa"))
                                        cmd.Parameters.AddWithValue("@CodNumCuota", DetFactura.Rows(i).Item("Cuota"))
                                        cmd.Parameters.AddWithValue("@CodMoneda", detFormaCobro.Rows(k).Item("CodMoneda"))
                                        cmd.Parameters.AddWithValue("@CodForCobro", detFormaCobro.Rows(k).Item("CodTipoCobro"))
                                        cmd.CommandText = sql
                                        cmd.ExecuteNonQuery()

                                        sql = ""
                                        ' Reduces the installment's balance by the same
                                        ' invoice-currency amount that was recorded as affected.
                                        sql = "UPDATE FACTURACOBRAR SET SALDOCUOTA = SALDOCUOTA- " & strImporteMon & " WHERE CODVENTA = @CodVenta AND CODNUMEROCUOTA = @CodNumCuota"
                                        cmd.Parameters.Clear()
                                        cmd.Parameters.AddWithValue("@CodVenta", DetFactura.Rows(i).Item("Codventa"))
                                        cmd.Parameters.AddWithValue("@CodNumCuota", DetFactura.Rows(i).Item("Cuota"))
                                        cmd.CommandText = sql
                                        cmd.ExecuteNonQuery()

                                        sql = ""
                                        ' Links the application number, the affected row and the
                                        ' collection. IMPMONCOBRO receives the payment-currency
                                        ' amount, and TIPOAFECTADO receives CodPagare, which is 0
                                        ' on this path.
                                        sql = "INSERT INTO APLICACIONRECIBO(CODAPLICACION, CODAFECTADA, CODCOBRANZA, CODMONEDA, CODFORCOBRO, FECHAAPLICACION, TIPOAFECTADO, COTIZACION1, COTIZACION2, CODUSUARIO, CODEMPRESA, COTIZACION1REC, COTIZACION2REC, CODVENTA, CODNUMCUOTA, IMPMONCOBRO) VALUES(" & CodAplicacion & ", " & CodAfectada & "," & CodCobranza & ", @CodMoneda, @CodForCobro, @FechaCobro, @TipoAfectado, @Cotizacion1, @Cotizacion2, " & CodUsuario & ", " & CodEmpresa & ",  @Cotizacion1Rec, @Cotizacion2Rec, @CodVenta, @CodNumCuota, " & strImpMonPaux & ")"
                                        cmd.Parameters.Clear()
                                        cmd.Parameters.AddWithValue("@CodMoneda", detFormaCobro.Rows(k).Item("CodMoneda"))
                                        cmd.Parameters.AddWithValue("@CodForCobro", detFormaCobro.Rows(k).Item("CodTipoCobro"))
                                        ' FechaCobro is sent as a string parameter, so SQL Server
                                        ' does the conversion to the column's type.
                                        cmd.Parameters.AddWithValue("@FechaCobro", FechaCobro)
                                        cmd.Parameters.AddWithValue("@TipoAfectado", DetFactura.Rows(i).Item("CodPagare"))
                                        ' ValorNumerico throws FormatException on an empty or
                                        ' malformed rate, which sends the call to the rollback
                                        ' path.
                                        cmd.Parameters.AddWithValue("@Cotizacion1", ValorNumerico(Cotizacion1hoy))
                                        cmd.Parameters.AddWithValue("@Cotizacion2", ValorNumerico(Cotizacion2hoy))
                                        cmd.Parameters.AddWithValue("@Cotizacion1Rec", ValorNumerico(Cotizacion1recibohoy))
                                        cmd.Parameters.AddWithValue("@Cotizacion2Rec", ValorNumerico(Cotizacion2recibohoy))
                                        cmd.Parameters.AddWithValue("@CodVenta", DetFactura.Rows(i).Item("Codventa"))
                                        cmd.Parameters.AddWithValue("@CodNumCuota", DetFactura.Rows(i).Item("Cuota"))
                                        cmd.CommandText = sql
                                        cmd.ExecuteNonQuery()
                                        cmd.Parameters.Clear()
                                        ' Lowering Importe in memory lets the next payment form
                                        ' see only what is still owed when it resumes on this row.
                                        DetFactura.Rows(i).Item("Importe") = DetFactura.Rows(i).Item("Importe") - ImporteMoneda
                                    Else
                                        'Actualizamos el codigo correspondiente en la tabla Facturaafectada2
                                        sql = ""
                                        ' Same numbering scheme for the note table. CodAfectada is
                                        ' shared with the other branch, so when the read fails it
                                        ' keeps the number set earlier in this call.
                                        sql = "SELECT MAX(CODAFECTADA2)AS MAXAFECTADA FROM FACTURAAFECTADA2"
                                        cmd.CommandText = sql
                                        dr = cmd.ExecuteReader
                                        Try
                                            Me.dr.Read()
                                            CodAfectada = dr("MAXAFECTADA") + 1
                                        Catch
                                        Finally
                                            Me.dr.Close()
                                            If CodAfectada = 0 Then
                                                CodAfectada = 1
                                            End If
                                        End Try

                                        sql = ""
                                        sql = "INSERT INTO FACTURAAFECTADA2(CODAFECTADA2, CODCOBRANZA, CODPAGARE, NUMEROCUOTA, CODMONEDA, CODFORCOBRO, IMPORTE, CODUSUARIO, CODEMPRESA, FECGRA) VALUES(" & CodAfectada & ", " & CodCobranza & ", @CodPagare, @NumeroCuota, @CodMoneda, @CodForCobro, " & strImportefCobrar & ", " & CodUsuario & ", " & CodEmpresa & ", Getdate())"
                                        cmd.Parameters.Clear()
                                        cmd.Parameters.AddWithValue("@CodPagare", DetFactura.Rows(i).Item("CodPagare"))
                                        cmd.Parameters.AddWithValue("@NumeroCuota", DetFactura.Rows(i).Item("Cuota"))
                                        cmd.Parameters.AddWithValue("@CodMoneda", detFormaCobro.Rows(k).Item("CodMoneda"))
                                        cmd.Parameters.AddWithValue("@CodForCobro", detFormaCobro.Rows(k).Item("CodTipoCobro"))
                                        cmd.CommandText = sql
                                        cmd.ExecuteNonQuery()

                                        sql = ""
                                        ' The note installment and the note's total balance (next
                                        ' statement) are both lowered by the same invoice-currency
                                        ' amount.
                                        sql = "UPDATE PAGARECUOTAS SET SALDO = SALDO- " & strImporteMon & " WHERE CODPAGARE = @CodPagare AND NUMEROCUOTA = @NumeroCuota"
                                        cmd.Parameters.Clear()
                                        cmd.Parameters.AddWithValue("@CodPagare", DetFactura.Rows(i).Item("CodPagare"))
                                        cmd.Parameters.AddWithValue("@NumeroCuota", DetFactura.Rows(i).Item("Cuota"))
                                        cmd.CommandText = sql
                                        cmd.ExecuteNonQuery()

                                        sql = ""
                                        sql = "UPDATE PAGARE SET SALDOPAGARE = SALDOPAGARE- " & strImporteMon & " WHERE CODPAGARE = @CodPagare"
                                        cmd.Parameters.Clear()
                                        cmd.Parameters.AddWithValue("@CodPagare", DetFactura.Rows(i).Item("CodPagare"))
                                        cmd.CommandText = sql
                                        cmd.ExecuteNonQuery()

                                        sql = ""
                                        ' TIPOAFECTADO gets the nonzero CodPagare here, and
                                        ' CODVENTA still comes from the DetFactura row.
                                        sql = "INSERT INTO APLICACIONRECIBO(CODAPLICACION, CODAFECTADA, CODCOBRANZA, CODMONEDA, CODFORCOBRO, FECHAAPLICACION, TIPOAFECTADO, COTIZACION1, COTIZACION2, CODUSUARIO, CODEMPRESA, COTIZACION1REC, COTIZACION2REC, CODVENTA, CODNUMCUOTA, IMPMONCOBRO) VALUES(" & CodAplicacion & ", " & CodAfectada & ", " & CodCobranza & ",  @CodMoneda, @CodForCobro, @FechaCobro, @TipoAfectado, @Cotizacion1, @Cotizacion2, " & CodUsuario & ", " & CodEmpresa & ",  @Cotizacion1Rec, @Cotizacion2Rec, @CodVenta, @CodNumCuota, " & strImpMonPaux & ")"
                                        cmd.Parameters.Clear()
                                        cmd.Parameters.AddWithValue("@CodMoneda", detFormaCobro.Rows(k).Item("CodMoneda"))
                                        cmd.Parameters.AddWithValue("@CodForCobro", detFormaCobro.Rows(k).Item("CodTipoCobro"))
                                        cmd.Parameters.AddWithValue("@FechaCobro", FechaCobro)
                                        cmd.Parameters.AddWithValue("@TipoAfectado", DetFactura.Rows(i).Item("CodPagare"))
                                        cmd.Parameters.AddWithValue("@Cotizacion1", ValorNumerico(Cotizacion1hoy))
                                        cmd.Parameters.AddWithValue("@Cotizacion2", ValorNumerico(Cotizacion2hoy))
                                        cmd.Parameters.AddWithValue("@Cotizacion1Rec", ValorNumerico(Cotizacion1recibohoy))
                                        cmd.Parameters.AddWithValue("@Cotizacion2Rec", ValorNumerico(Cotizacion2recibohoy))
                                        cmd.Parameters.AddWithValue("@CodVenta", DetFactura.Rows(i).Item("Codventa"))
                                        cmd.Parameters.AddWithValue("@CodNumCuota", DetFactura.Rows(i).Item("Cuota"))
                                        cmd.CommandText = sql
                                        cmd.ExecuteNonQuery()
                                        cmd.Parameters.Clear()
                                        ' Same in-memory decrement as on the invoice path, so a
                                        ' later payment form resuming here sees the remainder.
                                        DetFactura.Rows(i).Item("Importe") = DetFactura.Rows(i).Item("Importe") - ImporteMoneda
                                    End If

                                End If
                            Else
                                ' Marks that this form ran out at row i; the next form uses sw to
                                ' step back one row.
                                sw = 1
                                Exit For
                            End If
                        Next
                    End If

                Next
            End If

            ' Commits only after every payment form has been applied, so an error partway through
            ' leaves none of this call's changes.
            trans.Commit()
            Return True

        Catch ex As Exception
            Try
                ' Rolls back to the transaction name given at BeginTransaction.
                trans.Rollback("GeneraCobro")
            Catch ex2 As SqlException
                ' If the rollback itself fails while the connection is still attached, its error
                ' is reported instead of the original one; otherwise the code falls through and
                ' reports the original exception.
                If trans.Connection IsNot Nothing Then
                    MsgBox("Error" + vbCrLf + ex2.Message)
                    Return False
                End If
            End Try
            MsgBox("Error" + vbCrLf + ex.Message)
            Return False
        Finally
            ' Runs after every Return as well, so the connection is closed and handed to
            ' ser.Cerrar on both success and failure.
            cnn.Close()
            ser.Cerrar(cnn)
        End Try


    End Function

    ''' <summary>
    ''' Parses with the invariant culture and NumberStyles.Float, which accepts a sign, a dot
    ''' decimal and an exponent but no group separators. For example "7250.50" becomes 7250.50,
    ''' while "7.250,50" would throw, so callers must convert the text first.
    ''' </summary>
    Private Shared Function ValorNumerico(ByVal texto As String) As Decimal
        Return Decimal.Parse(texto, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture)
    End Function

End Class
