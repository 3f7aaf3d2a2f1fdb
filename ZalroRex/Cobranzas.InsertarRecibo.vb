#Region "Imports"

Imports System.Data.SqlClient
#End Region

Partial Public Class Cobranzas

#Region "Cobranzas"

    ''' <summary>
    ''' Records one receipt inside a single transaction and returns its CODCOBRANZA, or 0 when an
    ''' exception is caught. Amount and rate strings arrive in the es-PY style used by formato
    ''' ("1.234,5") and are rewritten to "1234.5" before reaching SQL. Steps run in a fixed order:
    ''' the last receipt number is stored, each payment line becomes a COBRANZAS row under one
    ''' shared code, the receipt is applied to invoice or promissory-note installments, then
    ''' cheques, cards, credit notes and DetDefinido rows are attached to that code, and only then
    ''' is the transaction committed.
    ''' </summary>
    Public Function Insertar_Recibo(ByVal CodUsuario As Long, ByVal CodSucursal As Long, ByVal CodEmpresa As Long, ByVal CodComprobante As Long, ByVal NumComprobante As String, ByVal TipoCobro As String, ByVal FechaCobro As String, ByVal TotalDescuento As Decimal, ByVal CodMonedaCobro As Long, ByVal Cotizacion1MR As String, ByVal Cotizacion2MR As String, ByVal CodCliente As Long, ByVal CodCobrador As Long, ByVal detFormaCobro As DataTable, ByVal DetFactura As DataTable, ByVal DetCheque As DataTable, ByVal DetTarjeta As DataTable, ByVal DetNCredito As DataTable, ByVal DetDefinido As DataTable, ByVal canDecimalRecibo As Integer, ByVal Vuelto As Decimal, ByVal FechaProceso As String, ByVal ImporteRecibo As String, ByVal dtBilletes As DataTable) As Long

        cnn = New SqlConnection
        ' Only the connection returned by ser.Abrir is used from here on; BeginTransaction below
        ' needs it to be open.
        cnn = ser.Abrir
        Dim cms As SqlCommand = cnn.CreateCommand
        ' The name "GeneraCobro" is the one passed to Rollback in the Catch block. Under
        ' ReadCommitted, plain reads such as the MAX queries release their shared locks as soon as
        ' they finish, whereas the UPDLOCK, HOLDLOCK hints on COBRANZAS hold theirs until commit
        ' or rollback.
        Dim trn As SqlTransaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "GeneraCobro")
        cms.Connection = cnn
        ' Every command below reuses cms; SqlClient rejects a command on a connection with a
        ' pending local transaction unless its Transaction property is that transaction, so this
        ' must be set before the first execute.
        cms.Transaction = trn

        Dim codMonedaVenta As Long
        ' 0 tells the COBRANZAS insert batch to allocate a new code; the first insert overwrites
        ' it with that code, and every later row of this receipt (extra payment lines, bill
        ' breakdowns, installment applications, cheques, cards, notes, DetDefinido rows) is
        ' written under it.
        Dim codigo As Long = 0
        Dim codMonedaCobranza As Integer
        Dim canDecimalMoneda As Integer
        Dim cotizacion As Decimal
        Dim total As Decimal
        Dim resto As Decimal
        Dim FaltanteMRPrincipal As Decimal
        Dim ImportePagado As Decimal
        Dim estado As Integer
        Dim cuota As Long
        Dim Cotizacion1, Cotizacion2 As String
        Dim codAfectada As Long
        Dim existeRecibo As Integer
        Dim codDesglose As Long
        Dim cuotaCompleta As Integer
        Try
            ' The new receipt number is saved first, inside the transaction, so a later failure
            ' rolls it back together with the rest. If no NUMERORECIBO row matches the three keys,
            ' nothing is updated and the method carries on.
            sql = "UPDATE NUMERORECIBO SET ULTIMO = @ULTIMO WHERE CODCOMPROBANTE = " & CodComprobante & " AND CODCOBRADOR = " & CodCobrador & " AND CODEMPRESA = " & CodEmpresa & ""
            cms.CommandText = sql
            cms.Parameters.Clear()
            cms.Parameters.Add(New SqlParameter("@ULTIMO", NumComprobante))
            cms.ExecuteNonQuery()
            cms.Parameters.Clear()
            Dim vuelto1 As Decimal
            Dim importeCobro As String
            total = ImporteRecibo
            ' Order matters: removing the thousands dots first and then turning the comma into a
            ' dot gives "1.234.567,50" to "1234567.50"; the other order would turn "1.234,50" into
            ' "1.234.50" and then "123450". The same two steps recur for each amount string below,
            ' because these strings go out as text parameters or are spliced into SQL, and SQL
            ' Server reads only the dot as a decimal separator.
            ImporteRecibo = ImporteRecibo.Replace(".", "")
            ImporteRecibo = ImporteRecibo.Replace(",", ".")

            ' TipoCobro is a string compared with 0, so VB converts it to a number: "0" sends the
            ' full receipt amount as SALDORECIBO, any other number sends 0, and a non-numeric
            ' value throws and ends in the rollback path.
            If TipoCobro = 0 Then
                importeCobro = ImporteRecibo
            Else
                importeCobro = 0
            End If

            Dim existeMPVenta As Integer = 0
            Dim primerafila As Integer = 0
            Dim canDecimal As Integer = 0
            Dim existeMPCobranza As Integer = 0
            Dim i As Integer
            Dim ImporteRFP As String
            Dim codFormaCobro As Long
            ' Each detFormaCobro row is one payment line: an amount in one currency by one payment
            ' form. Lines are keyed by (codigo, CodMoneda, CodTipoCobro), so two lines with the
            ' same currency and form end up merged into a single COBRANZAS row.
            If detFormaCobro.Rows.Count > 0 Then
                For i = 0 To detFormaCobro.Rows.Count - 1
                    ImporteRFP = detFormaCobro.Rows(i).Item("importe")
                    ImporteRFP = ImporteRFP.Replace(".", "")
                    ImporteRFP = ImporteRFP.Replace(",", ".")

                    ' Overwritten on every pass, so after the loop it holds the currency of the
                    ' last payment line; that value is what FACTURAAFECTADA and FACTURAAFECTADA2
                    ' receive below.
                    codMonedaCobranza = detFormaCobro.Rows(i).Item("CodMoneda")

                    ' Looks for a row already inserted for this receipt with the same currency and
                    ' payment form. On the first line codigo is still 0, so the search is for code
                    ' 0.
                    sql = "SELECT ISNULL(CODCOBRANZA,0) AS EXISTE FROM COBRANZAS WHERE CODCOBRANZA = " & codigo & " AND MON_CODMONEDA = " & detFormaCobro.Rows(i).Item("CODMONEDA") & " AND CODFORCOBRO = " & detFormaCobro.Rows(i).Item("CODTIPOCOBRO") & " AND CODEMPRESA = " & CodEmpresa & ""
                    cms.CommandText = sql
                    dr = cms.ExecuteReader
                    existeRecibo = 0
                    Try
                        dr.Read()
                        ' With no matching row, Read returns False and reading the column throws;
                        ' the empty Catch leaves existeRecibo at 0, which selects the insert path.
                        ' A found row returns its nonzero code and selects the update path.
                        If dr.Item("existe") = 0 Then
                            existeRecibo = 0
                        Else : existeRecibo = 1
                        End If
                    Catch ex As Exception
                    Finally
                        ' The shared reader must be closed before cms runs again, since a
                        ' connection without MARS allows only one open reader; Finally does it on
                        ' both outcomes.
                        dr.Close()
                    End Try
                    ' Like codMonedaCobranza, this keeps the last line's payment form for the
                    ' installment rows written later.
                    codFormaCobro = detFormaCobro.Rows(i).Item("CodTipoCobro")

                    Cotizacion1 = CStr(detFormaCobro.Rows(i).Item("cotizacion1"))
                    Cotizacion2 = CStr(detFormaCobro.Rows(i).Item("cotizacion2"))
                    ' Rates get the same dot and comma rewrite as amounts, e.g. "7.350,25" becomes
                    ' "7350.25".
                    Cotizacion1 = Cotizacion1.Replace(".", "")
                    Cotizacion1 = Cotizacion1.Replace(",", ".")
                    Cotizacion2 = Cotizacion2.Replace(".", "")
                    Cotizacion2 = Cotizacion2.Replace(",", ".")

                    If existeRecibo = 0 Then
                        sql = ""
                        ' One round trip both allocates and inserts. When codigo is 0 the batch
                        ' takes MAX(CODCOBRANZA)+1 (1 on an empty table, 42 when the highest is
                        ' 41); UPDLOCK with HOLDLOCK keeps that range locked until the transaction
                        ' ends, so another transaction using the same hints waits instead of
                        ' reading the same maximum. For later lines codigo is already set and
                        ' reused. IMPORTECOBRO and SALDOCOBRO both start at the line amount, and
                        ' the final SELECT hands the code back.
                        sql = "DECLARE @CODIGO AS NUMERIC(18) " & vbCrLf & _
                        "SET @CODIGO = " & codigo & " " & vbCrLf & _
                        "IF @CODIGO = 0 " & vbCrLf & _
                        "   BEGIN " & vbCrLf & _
                        "       SET @CODIGO = (SELECT ISNULL(MAX(CODCOBRANZA), 0) + 1 FROM COBRANZAS WITH (UPDLOCK, HOLDLOCK)) " & vbCrLf & _
                        "   END " & vbCrLf & _
                        "INSERT INTO COBRANZAS(CODCOBRANZA, MON_CODMONEDA, CODFORCOBRO, CODCOMPROBANTE, NUMCOMPROBANTE, TIPCOBRO, IMPORTECOBRO, SALDOCOBRO," & _
                        "FECHACOBRO, TOTALDESCUENTO, COTIZACION1, COTIZACION2, COTIZACION1MR, COTIZACION2MR, CODCLIENTE, CODCOBRADOR, MONEDARECIBO, CODUSUARIO, " & _
                        "CODEMPRESA, CODSUCURSAL, CODMONEDA, FECGRA, VUELTOMR, FECHAPROCESO, IMPORTERECIBO, SALDORECIBO)" & _
                        "VALUES(@CODIGO, " & detFormaCobro.Rows(i).Item("CODMONEDA") & "," & detFormaCobro.Rows(i).Item("CODTIPOCOBRO") & ", " & _
                        " " & CodComprobante & ", @NUMCOMPROBANTE, @TIPCOBRO, @IMPORTEFP, @IMPORTEFP, @FECHACOBRO, " & _
                        " @TOTALDESCUENTO, @COTIZACION1, @COTIZACION2, @COTIZACION1MR , @COTIZACION2MR ,  " & CodCliente & ", " & CodCobrador & ", " & CodMonedaCobro & ", " & CodUsuario & ", " & CodEmpresa & ", " & CodSucursal & ",  " & detFormaCobro.Rows(i).Item("CODMONEDA") & ", GETDATE(), @VUELTO, @FECHAPROCESO, @IMPORTERECIBO, @SALDORECIBO) " & vbCrLf & _
                        " SELECT @CODIGO AS CODIGO "

                        cms.CommandText = sql
                        cms.Parameters.Clear()
                        cms.Parameters.Add(New SqlParameter("@NUMCOMPROBANTE", NumComprobante))
                        cms.Parameters.Add(New SqlParameter("@TIPCOBRO", TipoCobro))
                        ' @IMPORTEFP is referenced twice in the batch but added once; a named
                        ' SqlParameter can appear any number of times in the text.
                        cms.Parameters.Add(New SqlParameter("@IMPORTEFP", ImporteRFP))
                        cms.Parameters.Add(New SqlParameter("@FECHACOBRO", FechaCobro))
                        cms.Parameters.Add(New SqlParameter("@COTIZACION1", Cotizacion1))
                        cms.Parameters.Add(New SqlParameter("@COTIZACION2", Cotizacion2))
                        cms.Parameters.Add(New SqlParameter("@COTIZACION1MR", Cotizacion1MR))
                        cms.Parameters.Add(New SqlParameter("@COTIZACION2MR", Cotizacion2MR))
                        cms.Parameters.Add(New SqlParameter("@FECHAPROCESO", FechaProceso))
                        cms.Parameters.Add(New SqlParameter("@IMPORTERECIBO", ImporteRecibo))
                        cms.Parameters.Add(New SqlParameter("@SALDORECIBO", importeCobro))
                        cms.Parameters.Add(New SqlParameter("@TOTALDESCUENTO", TotalDescuento))
                        cms.Parameters.Add(New SqlParameter("@VUELTO", Vuelto))
                        ' The INSERT yields no result set, so the reader lands on the SELECT
                        ' @CODIGO row, the only one returned; codigo is taken from it and the
                        ' reader closed before the next command.
                        dr = cms.ExecuteReader
                        If dr.HasRows Then
                            dr.Read()
                            codigo = dr.Item("CODIGO")
                            dr.Close()
                        End If
                        cms.Parameters.Clear()

                        ' Only newly created COBRANZAS rows get a companion CAJAFACTURASCREDITO
                        ' row with the same three-part key; merged lines reuse the existing one.
                        sql = "INSERT INTO CAJAFACTURASCREDITO(CODCOBRANZA, MON_CODMONEDA, CODFORCOBRO) VALUES(" & codigo & ", " & detFormaCobro.Rows(i).Item("CODMONEDA") & ", " & detFormaCobro.Rows(i).Item("CODTIPOCOBRO") & ") " & vbCrLf & _
                        ""

                        cms.CommandText = sql
                        cms.ExecuteNonQuery()
                    Else
                        sql = ""
                        ' Merging adds the line amount to both totals: cash lines of 100 and 50 in
                        ' the same currency leave one row with IMPORTECOBRO and SALDOCOBRO raised
                        ' from the 100 set at insert to 150.
                        sql = "UPDATE COBRANZAS SET IMPORTECOBRO = IMPORTECOBRO + @IMPORTEFP, SALDOCOBRO = SALDOCOBRO + @IMPORTEFP" & _
                        " WHERE CODCOBRANZA = " & codigo & " and MON_CODMONEDA = " & detFormaCobro.Rows(i).Item("CodMoneda") & " and CODFORCOBRO = " & detFormaCobro.Rows(i).Item("CodTipoCobro") & " AND CODEMPRESA = " & CodEmpresa & ""
                        cms.CommandText = sql
                        cms.Parameters.Clear()
                        cms.Parameters.Add(New SqlParameter("@IMPORTEFP", ImporteRFP))
                        cms.ExecuteNonQuery()
                        cms.Parameters.Clear()
                    End If

                    canDecimalMoneda = detFormaCobro.Rows(i).Item("DecimalMonedaPrincipal")

                    ' dtBilletes holds the bill counts for all payment lines; LINEACOBRO is
                    ' compared with i, the zero-based position of the line in detFormaCobro, so
                    ' bill rows must be numbered that way.
                    If dtBilletes.Rows.Count > 0 Then
                        Dim cuanBill As Integer = 0
                        Dim J As Integer = 0
                        For J = 0 To dtBilletes.Rows.Count - 1
                            If dtBilletes.Rows(J).Item("LINEACOBRO") = i Then
                                cuanBill = cuanBill + 1
                            End If
                        Next

                        ' Lines with no bills get no breakdown; each line that has bills gets one
                        ' header.
                        If cuanBill > 0 Then
                            ' The header code is MAX(CODDESGLOSE)+1 (1 on an empty table). The
                            ' batch writes the header, one DESGLOSEBILLETEDETALLE row holding the
                            ' whole line amount, and returns the new code for the per-bill rows.
                            sql = "DECLARE @CODDESGLOSE NUMERIC(9) " & _
                                " SET @CODDESGLOSE = (SELECT ISNULL(MAX(CODDESGLOSE),0) + 1 FROM DESGLOSEBILLETE) " & vbCrLf & _
                                " INSERT INTO DESGLOSEBILLETE (CODDESGLOSE, CODCOBRANZA, MON_CODMONEDA, CODFORCOBRO, CODEMPRESA, CODUSUARIO, FECGRA) " & vbCrLf & _
                                " VALUES(@CODDESGLOSE, " & codigo & ", " & detFormaCobro.Rows(i).Item("CodMoneda") & ", " & detFormaCobro.Rows(i).Item("CodTipoCobro") & ", " & CodEmpresa & ", " & CodUsuario & ", GETDATE()) " & vbCrLf & _
                                " INSERT INTO DESGLOSEBILLETEDETALLE (CODDESGLOSE, CODMONEDA, IMPORTE) " & vbCrLf & _
                                " VALUES(@CODDESGLOSE, " & detFormaCobro.Rows(i).Item("CodMoneda") & ", @IMPORTEFP ) " & vbCrLf & _
                                " SELECT @CODDESGLOSE  AS CODDESGLOSE "
                            cms.CommandText = sql
                            cms.Parameters.Clear()
                            cms.Parameters.Add(New SqlParameter("@IMPORTEFP", ImporteRFP))
                            ' The batch returns a single row, so codDesglose ends up as the header
                            ' just created.
                            dr = cms.ExecuteReader
                            While (dr.Read)
                                codDesglose = dr.Item("CODDESGLOSE")
                            End While
                            sql = ""
                            cms.Parameters.Clear()


                            Dim valorBillete As String
                            Dim kk As Integer
                            ' All matching bill rows are joined into one batch run once. Each
                            ' value gets its own parameter named after its index in dtBilletes, so
                            ' rows 3 and 5 add @VALOR3 and @VALOR5 and never collide; T-SQL
                            ' accepts the INSERT statements back to back without separators.
                            For kk = 0 To dtBilletes.Rows.Count - 1
                                If dtBilletes.Rows(kk).Item("LINEACOBRO") = i Then
                                    ' Bill values use the same rewrite, e.g. "100.000" becomes
                                    ' "100000".
                                    valorBillete = dtBilletes.Rows(kk).Item("VALOR")
                                    valorBillete = valorBillete.Replace(".", "")
                                    valorBillete = valorBillete.Replace(",", ".")

                                    sql = sql & "INSERT INTO DESGLOSEBILLETEDET(CODDESGLOSE, CODMONEDA, CODBILLETE, CANTIDAD, IMPORTE) " & _
                                    " VALUES (" & codDesglose & ", " & detFormaCobro.Rows(i).Item("CodMoneda") & ", " & dtBilletes.Rows(kk).Item("CODBILLETE") & ",  " & dtBilletes.Rows(kk).Item("CANTIDAD") & ", @VALOR" & kk & "  )"
                                    cms.Parameters.Add(New SqlParameter("@VALOR" & kk, valorBillete))
                                End If
                            Next
                            ' The header reader stays open while the text is built and must be
                            ' closed here before ExecuteNonQuery can use the connection.
                            dr.Close()

                            cms.CommandText = sql
                            cms.ExecuteNonQuery()
                            cms.Parameters.Clear()
                        End If

                    End If

                Next

                ' This block sits inside the payment-line check, so installments are applied only
                ' when detFormaCobro has rows; codigo and the last line's currency and form are
                ' used for every application.
                If DetFactura.Rows.Count > 0 Then

                    If primerafila <> 0 Then
                        If existeMPVenta > 0 Then
                            existeMPVenta = existeMPVenta - 1
                        End If
                    End If

                    Dim importeCuota As Decimal
                    Dim j As Integer
                    ' Each DetFactura row is one installment; impRecibo is how much of this
                    ' receipt goes to it. The loop stops at the first row whose impRecibo is zero
                    ' or negative (Exit For below), so rows after it are never applied even if
                    ' they carry an amount.
                    For j = 0 To DetFactura.Rows.Count - 1
                        resto = DetFactura.Rows(j).Item("impRecibo")
                        existeMPVenta = j
                        If resto > 0 Then
                            primerafila = 0
                            codMonedaVenta = DetFactura.Rows(j).Item("CODMONEDA")
                            cotizacion = DetFactura.Rows(j).Item("COTIZACIONDEBITO")

                            importeCuota = DetFactura.Rows(j).Item("Importe")
                            total = DetFactura.Rows(j).Item("SALDOMONEDAPRINCIPAL")
                            cuota = DetFactura.Rows(j).Item("CUOTA")
                            cotizacion = DetFactura.Rows(j).Item("CotizacionDia")
                            canDecimalMoneda = DetFactura.Rows(j).Item("CantidadDecimales")

                            ' Importe is the installment's still-unpaid amount; rows where it is
                            ' zero or negative write nothing.
                            If importeCuota > 0 Then
                                FaltanteMRPrincipal = importeCuota

                                ' The applied amount is the smaller of the two: Importe 500 with
                                ' impRecibo 300 applies 300; Importe 200 with impRecibo 300
                                ' applies 200 and leaves resto at 100. resto is reloaded from the
                                ' next row's impRecibo, so a leftover is not carried to the next
                                ' installment.
                                If FaltanteMRPrincipal > resto Then
                                    FaltanteMRPrincipal = resto
                                    resto = 0
                                ElseIf FaltanteMRPrincipal <= resto Then
                                    resto = resto - FaltanteMRPrincipal
                                    cuotaCompleta = 1
                                End If

                                ImportePagado = FaltanteMRPrincipal
                                If cuotaCompleta = 1 Then
                                    If importeCuota < ImportePagado Then
                                        ImportePagado = importeCuota
                                        FaltanteMRPrincipal = importeCuota
                                    End If
                                End If
                                Dim ImporteP As String
                                Dim ImporteMR As String
                                Dim strCodMoneda As String
                                Dim ImporteMP As String
                                Dim ImportePR As String
                                strCodMoneda = DetFactura.Rows(j).Item("CodMoneda")
                                ImporteP = FaltanteMRPrincipal
                                ImporteMR = ImportePagado
                                ' Written in es-PY (formato) whatever the current culture, then
                                ' turned into the form SQL Server reads: 1234,5 becomes 1234.5.
                                ImporteMP = FaltanteMRPrincipal.ToString(formato)
                                ImportePR = ImportePagado.ToString(formato)
                                ImporteMP = ImporteMP.Replace(".", "")
                                ImporteMP = ImporteMP.Replace(",", ".")
                                ImportePR = ImportePR.Replace(".", "")
                                ImportePR = ImportePR.Replace(",", ".")

                                ' A CodPagare of 0 marks an invoice installment, recorded in
                                ' FACTURAAFECTADA and FACTURACOBRAR; any other value is a
                                ' promissory-note installment, recorded in FACTURAAFECTADA2,
                                ' PAGARECUOTAS and PAGARE.
                                If DetFactura.Rows(j).Item("CodPagare") = 0 Then

                                    sql = ""
                                    ' The next FACTURAAFECTADA code is the current maximum plus
                                    ' one, read fresh for every installment so rows inserted
                                    ' earlier in this loop are counted.
                                    sql = "SELECT MAX(CODAFECTADA)AS MAXAFECTADA FROM FACTURAAFECTADA"
                                    cms.CommandText = sql
                                    dr = cms.ExecuteReader
                                    Try
                                        dr.Read()
                                        codAfectada = dr.Item("MAXAFECTADA") + 1
                                    Catch ex As Exception
                                    Finally
                                        dr.Close()
                                        ' Nothing for a Long is 0, so if the read throws while
                                        ' codAfectada is still 0, the first code becomes 1.
                                        If codAfectada = Nothing Then
                                            codAfectada = 1
                                        End If
                                    End Try
                                    sql = ""
                                    ' ImporteMP has a dot decimal and no thousands marks, so it
                                    ' can be placed in the SQL text as a numeric literal, e.g.
                                    ' 1234.5.
                                    sql = "INSERT INTO FACTURAAFECTADA(CODAFECTADA, CODCOBRANZA, CODVENTA, CODNUMEROCUOTA, CODMONEDA, CODFORCOBRO, IMPORTE, CODUSUARIO, CODEMPRESA, FECGRA)" & _
                                    " VALUES(" & codAfectada & ", " & codigo & ", " & _
                                    DetFactura.Rows(j).Item("Codventa") & ", " & DetFactura.Rows(j).Item("Cuota") & ", " & codMonedaCobranza & ", " & codFormaCobro & ", " & ImporteMP & ", " & CodUsuario & ", " & CodEmpresa & ", Getdate())"
                                    cms.CommandText = sql
                                    cms.ExecuteNonQuery()

                                    sql = ""
                                    ' ImportePR holds the same value as ImporteMP, since both come
                                    ' from the applied amount; SALDOCUOTA 500 minus 300 leaves
                                    ' 200.
                                    sql = "UPDATE FACTURACOBRAR SET SALDOCUOTA = SALDOCUOTA- " & ImportePR & " WHERE CODVENTA = " & DetFactura.Rows(j).Item("Codventa") & " AND CODNUMEROCUOTA = " & DetFactura.Rows(j).Item("Cuota") & ""
                                    cms.CommandText = sql
                                    cms.ExecuteNonQuery()

                                    ' The caller's DataTable row is reduced too, so a row with
                                    ' Importe 500 paid 300 reads 200 after the call.
                                    DetFactura.Rows(j).Item("Importe") = DetFactura.Rows(j).Item("Importe") - ImportePagado

                                Else

                                    sql = ""
                                    ' Same allocation as for FACTURAAFECTADA, on the separate
                                    ' CODAFECTADA2 sequence.
                                    sql = "SELECT MAX(CODAFECTADA2)AS MAXAFECTADA FROM FACTURAAFECTADA2"
                                    cms.CommandText = sql
                                    dr = cms.ExecuteReader
                                    Try
                                        dr.Read()
                                        codAfectada = dr.Item("MAXAFECTADA") + 1
                                    Catch ex As Exception
                                    Finally
                                        dr.Close()
                                        If codAfectada = Nothing Then
                                            codAfectada = 1
                                        End If
                                    End Try

                                    sql = ""
                                    sql = "INSERT INTO FACTURAAFECTADA2(CODAFECTADA2, CODCOBRANZA, CODPAGARE, NUMEROCUOTA, CODMONEDA, CODFORCOBRO, IMPORTE, CODUSUARIO, CODEMPRESA, FECGRA)" & _
                                    " VALUES(" & codAfectada & ", " & codigo & ", " & _
                                    DetFactura.Rows(j).Item("CodPagare") & ", " & DetFactura.Rows(j).Item("Cuota") & ", " & codMonedaCobranza & ", " & codFormaCobro & ", " & ImporteMP & ", " & CodUsuario & ", " & CodEmpresa & ", Getdate())"
                                    cms.CommandText = sql
                                    cms.ExecuteNonQuery()

                                    sql = ""
                                    ' The applied amount comes off both the installment in
                                    ' PAGARECUOTAS and the note total in PAGARE, so the two stay
                                    ' in step.
                                    sql = "UPDATE PAGARECUOTAS SET SALDO = SALDO- " & ImportePR & " WHERE CODPAGARE = " & DetFactura.Rows(j).Item("CodPagare") & " AND NUMEROCUOTA = " & DetFactura.Rows(j).Item("Cuota") & ""
                                    cms.CommandText = sql
                                    cms.ExecuteNonQuery()

                                    sql = ""
                                    sql = "UPDATE PAGARE SET SALDOPAGARE = SALDOPAGARE- " & ImportePR & " WHERE CODPAGARE = " & DetFactura.Rows(j).Item("CodPagare") & ""
                                    cms.CommandText = sql
                                    cms.ExecuteNonQuery()

                                    ' As for invoices, the caller's row shows the reduced Importe.
                                    DetFactura.Rows(j).Item("Importe") = DetFactura.Rows(j).Item("Importe") - ImportePagado

                                End If

                            End If
                        Else
                            primerafila = 1
                            Exit For
                        End If
                    Next
                End If
            End If

            If DetCheque.Rows.Count > 0 Then

                Dim codEstado As Long

                ' Looked up once before the loop, so every cheque in this receipt gets the same
                ' CODESTADO.
                codEstado = sentfuncion.Validar_Tabla("CODESTADO", "ESTADOCHEQUE", "NUMESTADO", "0", CodEmpresa)

                Dim im As Integer
                For im = 0 To DetCheque.Rows.Count - 1
                    Dim importeCheque As String

                    Dim totalCheques As Decimal

                    ' Cheque amounts take the dot and comma rewrite; the rates read next go only
                    ' through Funcion.Cadenas.Reemplazar where the parameters are built.
                    importeCheque = CStr(DetCheque.Rows(im).Item("importe"))
                    importeCheque = importeCheque.Replace(".", "")
                    importeCheque = importeCheque.Replace(",", ".")

                    Cotizacion1 = CStr(DetCheque.Rows(im).Item("cotizacion1"))
                    Cotizacion2 = CStr(DetCheque.Rows(im).Item("cotizacion2"))

                    sql = ""
                    ' codmoneda fills both COB_CODMONEDA and CODMONEDA, codTipoFP is the payment
                    ' form, and every cheque hangs off codigo; the cheque number, due date,
                    ' amount, rates and drawer go in as parameters.
                    sql = "INSERT INTO CHEQUERECIBIDO(CODCOBRANZA, CODSUCURSAL, CODESTADO, CODUSUARIO, CODEMPRESA, COB_CODMONEDA, CODFORCOBRO, NUMCHEQUE, CODMONEDA, CODBANCO, FECHAVCTO, IMPORTE, COTIZACION1, COTIZACION2, LIBRADOR, FECGRA) VALUES (" & codigo & "," & _
                    "" & CodSucursal & "," & codEstado & ", '" & CodUsuario & "'," & CodEmpresa & ", " & DetCheque.Rows(im).Item("codmoneda") & ", " & DetCheque.Rows(im).Item("codTipoFP") & ", @NUMCHEQUE, " & DetCheque.Rows(im).Item("codmoneda") & "," & _
                    " " & DetCheque.Rows(im).Item("codbanco") & ", @FECHAVCTO, @IMPORTE, @COTIZACION1, @COTIZACION2, @LIBRADOR,  Getdate() )"
                    cms.CommandText = sql
                    cms.Parameters.Clear()
                    cms.Parameters.Add(New SqlParameter("@FECHAVCTO", CStr(DetCheque.Rows(im).Item("Vencimiento"))))
                    cms.Parameters.Add(New SqlParameter("@IMPORTE", importeCheque))
                    cms.Parameters.Add(New SqlParameter("@COTIZACION1", Funcion.Cadenas.Reemplazar(Cotizacion1, ",", ".")))
                    cms.Parameters.Add(New SqlParameter("@COTIZACION2", Funcion.Cadenas.Reemplazar(Cotizacion2, ",", ".")))
                    cms.Parameters.Add(New SqlParameter("@NUMCHEQUE", DetCheque.Rows(im).Item("numerocheque").ToString()))
                    cms.Parameters.Add(New SqlParameter("@LIBRADOR", DetCheque.Rows(im).Item("librador").ToString()))
                    cms.ExecuteNonQuery()
                    cms.Parameters.Clear()
                Next
            End If

            ' Each card row becomes a TARJETA row under codigo with ESTADO 0, since estadoTarjeta
            ' is never changed; the card number is passed as text.
            If DetTarjeta.Rows.Count > 0 Then

                Dim iTar As Integer
                Dim estadoTarjeta As Long = 0
                Dim importeFP As Decimal
                Dim importeTarjeta As String
                For iTar = 0 To DetTarjeta.Rows.Count - 1

                    importeTarjeta = CStr(DetTarjeta.Rows(iTar).Item("importe"))
                    importeTarjeta = importeTarjeta.Replace(".", "")
                    importeTarjeta = importeTarjeta.Replace(",", ".")

                    Cotizacion1 = CStr(DetTarjeta.Rows(iTar).Item("cotizacion1"))
                    Cotizacion2 = CStr(DetTarjeta.Rows(iTar).Item("cotizacion2"))

                    sql = ""
                    sql = "INSERT INTO TARJETA(CODCOBRANZA, ESTADO, CODMONEDA, CODFORCOBRO," & _
                    "CODTARJETA, NUMTARJETA, CODMONEDATAR, IMPORTE, COTIZACION1, COTIZACION2) VALUES (" & codigo & "," & estadoTarjeta & ", " & DetTarjeta.Rows(iTar).Item("codmoneda") & ", " & DetTarjeta.Rows(iTar).Item("codTipoFP") & ", " & DetTarjeta.Rows(iTar).Item("codTarjeta") & ", @NUMTARJETA, " & DetTarjeta.Rows(iTar).Item("codmoneda") & ", @IMPORTE, @COTIZACION1, @COTIZACION2)"

                    cms.CommandText = sql
                    cms.Parameters.Clear()
                    cms.Parameters.Add(New SqlParameter("@IMPORTE", importeTarjeta))
                    cms.Parameters.Add(New SqlParameter("@COTIZACION1", Funcion.Cadenas.Reemplazar(Cotizacion1, ",", ".")))
                    cms.Parameters.Add(New SqlParameter("@COTIZACION2", Funcion.Cadenas.Reemplazar(Cotizacion2, ",", ".")))
                    cms.Parameters.Add(New SqlParameter("@NUMTARJETA", DetTarjeta.Rows(iTar).Item("numeroTarjeta").ToString()))
                    cms.ExecuteNonQuery()
                    cms.Parameters.Clear()

                Next
            End If

            ' Credit notes follow the card pattern: ESTADO 0 for every row, codTipCom stored as
            ' CODCOMPROBANTE and NroCredito as the note number.
            If DetNCredito.Rows.Count > 0 Then

                Dim iNota As Integer
                Dim estadoNota As Long = 0
                Dim importeFP As Decimal
                Dim importeNota As String
                For iNota = 0 To DetNCredito.Rows.Count - 1

                    importeNota = CStr(DetNCredito.Rows(iNota).Item("importe"))
                    importeNota = importeNota.Replace(".", "")
                    importeNota = importeNota.Replace(",", ".")

                    Cotizacion1 = CStr(DetNCredito.Rows(iNota).Item("cotizacion1"))
                    Cotizacion2 = CStr(DetNCredito.Rows(iNota).Item("cotizacion2"))

                    sql = ""
                    sql = "INSERT INTO NOTACREDITO(CODCOBRANZA, ESTADO, CODMONEDA, CODFORCOBRO," & _
                    "CODCOMPROBANTE, NUMNOTACREDITO, CODMONEDANC, IMPORTE, COTIZACION1, COTIZACION2) VALUES (" & codigo & "," & estadoNota & ", " & DetNCredito.Rows(iNota).Item("codmoneda") & ", " & DetNCredito.Rows(iNota).Item("codTipoFP") & ", " & DetNCredito.Rows(iNota).Item("codTipCom") & ", @NROCREDITO, " & DetNCredito.Rows(iNota).Item("codmoneda") & ", @IMPORTE, @COTIZACION1, @COTIZACION2)"

                    cms.CommandText = sql
                    cms.Parameters.Clear()
                    cms.Parameters.Add(New SqlParameter("@IMPORTE", importeNota))
                    cms.Parameters.Add(New SqlParameter("@COTIZACION1", Funcion.Cadenas.Reemplazar(Cotizacion1, ",", ".")))
                    cms.Parameters.Add(New SqlParameter("@COTIZACION2", Funcion.Cadenas.Reemplazar(Cotizacion2, ",", ".")))
                    cms.Parameters.Add(New SqlParameter("@NROCREDITO", DetNCredito.Rows(iNota).Item("NroCredito").ToString()))
                    cms.ExecuteNonQuery()
                    cms.Parameters.Clear()

                Next
            End If

            ' Each DetDefinido row gets its own code, MAX(CODDEFINIDO)+1 read before its insert,
            ' so rows added earlier in the loop raise the next value.
            If DetDefinido.Rows.Count > 0 Then

                Dim codDefinido2 As Long


                Dim iDef As Integer
                Dim importeFP As Decimal
                Dim importeDefinido As String
                For iDef = 0 To DetDefinido.Rows.Count - 1

                    importeDefinido = CStr(DetDefinido.Rows(iDef).Item("importe"))
                    importeDefinido = importeDefinido.Replace(".", "")
                    importeDefinido = importeDefinido.Replace(",", ".")
                    Cotizacion1 = CStr(DetDefinido.Rows(iDef).Item("cotizacion1"))
                    Cotizacion2 = CStr(DetDefinido.Rows(iDef).Item("cotizacion2"))

                    sql = ""
                    sql = "SELECT MAX(CODDEFINIDO)AS MAXDEFINIDO FROM DEFINIDOS"
                    cms.CommandText = sql
                    dr = cms.ExecuteReader
                    Try
                        dr.Read()
                        codDefinido2 = dr.Item("MAXDEFINIDO") + 1
                    Catch ex As Exception
                    Finally
                        dr.Close()
                        ' As with the installment codes, a code still 0 after the read becomes 1.
                        If codDefinido2 = Nothing Then
                            codDefinido2 = 1
                        End If
                    End Try
                    sql = ""
                    sql = "INSERT INTO DEFINIDOS(CODDEFINIDO , CODCOBRANZA, CODMONEDA, CODFORCOBRO, " & _
                        "DESDEFINIDO, IMPORTE) VALUES (" & codDefinido2 & ", " & codigo & ", " & DetDefinido.Rows(iDef).Item("codmoneda") & ", " & DetDefinido.Rows(iDef).Item("codTipoFP") & ", @DESDEFINIDO, @IMPORTE)"
                    cms.CommandText = sql
                    cms.Parameters.Clear()
                    cms.Parameters.Add(New SqlParameter("@IMPORTE", importeDefinido))
                    cms.Parameters.Add(New SqlParameter("@DESDEFINIDO", DetDefinido.Rows(iDef).Item("DesDefinido").ToString()))
                    cms.ExecuteNonQuery()
                    cms.Parameters.Clear()
                Next
            End If

            ' Commit happens only after every section has succeeded; any earlier exception jumps
            ' to the Catch with nothing committed. When detFormaCobro had no rows, codigo is still
            ' 0 and that is what gets returned.
            trn.Commit()

            Insertar_Recibo = codigo
        Catch ex As Exception
            ' The message is shown before the rollback and again at the end of this block, so on
            ' the usual path the user sees it twice.
            MsgBox(ex.Message)
            Try
                ' The name matches the one given to BeginTransaction. If the rollback itself fails
                ' while trn.Connection is still set, a second message appears and the method exits
                ' with 0; SqlTransaction.Connection becomes Nothing once the transaction is no
                ' longer usable, in which case control falls through to the message below.
                trn.Rollback("GeneraCobro")
            Catch exSql As SqlException
                If Not trn.Connection Is Nothing Then
                    MsgBox("Error" & vbCrLf & exSql.Message)
                    Insertar_Recibo = Nothing
                    Exit Function
                End If
            End Try
            MsgBox("Error" & vbCrLf & ex.Message)
            ' Nothing for a Long return is 0.
            Insertar_Recibo = Nothing
        Finally
            ' Finally runs on every exit, including the Exit Function in the Catch, so the
            ' connection is closed and handed to ser.Cerrar whether or not the receipt was saved.
            cnn.Close()
            ser.Cerrar(cnn)
        End Try
    End Function

#End Region

End Class
