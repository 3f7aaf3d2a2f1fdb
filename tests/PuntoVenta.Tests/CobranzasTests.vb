' Collection receipts (ZalroRex.Cobranzas). The instalments a receipt collects come from sales and
' promissory notes, made here with plain INSERTs of the columns the receipts read.
Public Class CobranzasTests
    ''' <summary>
    ''' Company context shared by every row inserted here and every call to cob. It supplies the
    ''' company code, branch, currency, user and collector. xUnit builds a new class instance for
    ''' each Fact, so each test starts with its own emp and cob.
    ''' </summary>
    Private ReadOnly emp As New Empresa
    ''' <summary>
    ''' The object under test. Every receipt, application, deletion and read in the Facts goes
    ''' through this instance.
    ''' </summary>
    Private ReadOnly cob As New ZalroRex.Cobranzas
    ''' <summary>
    ''' Set only in the constructor. They hold the client, the single payment form, and the receipt
    ''' and credit-sale voucher types that all helpers reference.
    ''' </summary>
    Private ReadOnly cliente, forma, recibo, factura As Long
    Private Const Fecha As String = "10/11/2026"

    Sub New()
        cliente = Nuevo("CLIENTES", "CODCLIENTE")
        ' Surname and given name are stored apart; the header and debit reads later expect them
        ' joined as "BENITEZ, ANA".
        Ejecutar("INSERT INTO CLIENTES (CODCLIENTE, CODEMPRESA, NUMCLIENTE, APELLIDO, NOMBRE) VALUES (@p0, @p1, 'C1', 'BENITEZ', 'ANA')", cliente, emp.Codigo)
        forma = Nuevo("TIPOFORMACOBRO", "CODFORCOBRO")
        ' The only payment form created. Formas, Cheques, Tarjetas, Notas and Definidos all point
        ' at it, so the per-form reads in the detail test find one form.
        Ejecutar("INSERT INTO TIPOFORMACOBRO (CODFORCOBRO, CODEMPRESA, NUMFORCOBRO, DESFORCOBRO) VALUES (@p0, @p1, 'EF', 'EFECTIVO')", forma, emp.Codigo)
        ' recibo is the voucher type given to every receipt. factura is reused for sales,
        ' promissory notes and credit notes, and its description "FACTURA CREDITO" is read back
        ' through DsCargarNCredito.
        recibo = Comprobante("RECIBO")
        factura = Comprobante("FACTURA CREDITO")
    End Sub

    ''' <summary>
    ''' Creates a voucher type whose number is "T" plus its code, for example code 3 gives "T3", so
    ''' the two types made per test never share a number.
    ''' </summary>
    Private Function Comprobante(ByVal descripcion As String) As Long
        Dim cod As Long = Nuevo("TIPOCOMPROBANTE", "CODCOMPROBANTE")
        Ejecutar("INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, CODEMPRESA, NUMTIPOCOMPRO, DESCOMPROBANTE) VALUES (@p0, @p1, @p2, @p3)", cod, emp.Codigo, "T" & cod, descripcion)
        Return cod
    End Function

    ' A credit sale in the company's currency with one FACTURACOBRAR row per instalment (due a month apart).
    Private Function NuevaVenta(ByVal ParamArray cuotas() As Decimal) As Long
        Dim cod As Long = Nuevo("VENTAS", "CODVENTA")
        ' The sale carries state 0 and rates 1 and 1, in the company currency. Its number is
        ' "001-001-" plus its code, which Cobranzas_FacturaAfectada is expected to return as
        ' NUMVENTA.
        Ejecutar("INSERT INTO VENTAS (CODVENTA, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMVENTA, FECHAVENTA, CODCLIENTE, CODMONEDA, COTIZACION1, COTIZACION2, ESTADO) " &
                 "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, 1, 1, 0)", cod, emp.Codigo, emp.Sucursal, factura, "001-001-" & cod, New Date(2026, 10, 1), cliente, emp.Moneda)
        ' Instalment i+1 falls due i months after the first one. IMPORTECUOTA and SALDOCUOTA both
        ' take @p4, so each instalment starts wholly unpaid. NuevaVenta(100000, 100000) gives
        ' instalments 1 and 2, each with balance 100000.
        For i As Integer = 0 To cuotas.Length - 1
            Ejecutar("INSERT INTO FACTURACOBRAR (CODVENTA, CODNUMEROCUOTA, CODEMPRESA, FECHAVCTO, IMPORTECUOTA, SALDOCUOTA) VALUES (@p0, @p1, @p2, @p3, @p4, @p4)",
                     cod, i + 1, emp.Codigo, New Date(2026, 11, 1).AddMonths(i), cuotas(i))
        Next
        Return cod
    End Function

    ' A promissory note of the client with its instalments (due from the 15th of November on).
    Private Function NuevoPagare(ByVal ParamArray cuotas() As Decimal) As Long
        Dim cod As Long = Nuevo("PAGARE", "CODPAGARE")
        ' IMPORTE and SALDOPAGARE both take the sum of the instalments. The header due date is
        ' that of the last instalment (AddMonths(Length - 1)). Two instalments of 60000 give a
        ' header of 120000 due one month after the first instalment.
        Ejecutar("INSERT INTO PAGARE (CODPAGARE, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMPAGARE, CODCLIENTE, FECHAEMISION, FECHAVCTO, CODMONEDA, COTIZACION1, COTIZACION2, IMPORTE, SALDOPAGARE) " &
                 "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, 1, 1, @p9, @p9)",
                 cod, emp.Codigo, emp.Sucursal, factura, "P-" & cod, cliente, New Date(2026, 10, 1), New Date(2026, 11, 15).AddMonths(cuotas.Length - 1), emp.Moneda, cuotas.Sum())
        For i As Integer = 0 To cuotas.Length - 1
            ' @p3 fills both IMPORTE and SALDO, so every note instalment starts with its full
            ' amount outstanding.
            Ejecutar("INSERT INTO PAGARECUOTAS (CODPAGARE, NUMEROCUOTA, FECVENCIMIENTO, IMPORTE, SALDO) VALUES (@p0, @p1, @p2, @p3, @p3)", cod, i + 1, New Date(2026, 11, 15).AddMonths(i), cuotas(i))
        Next
        Return cod
    End Function

    ''' <summary>
    ''' An empty table with just an "importe" column. It is passed wherever a test collects no
    ''' cheques, cards, credit notes or other forms.
    ''' </summary>
    Private Shared Function Vacia() As DataTable
        Return Tabla("importe")
    End Function

    ' Payment-form lines as the receipt screen fills them: cash in the company's currency at rate 1.
    Private Function Formas(ByVal ParamArray importes() As String) As DataTable
        ' One line per amount typed as the screen shows it, for example "150.000".
        ' importeMonedaPrincipal and SaldoFC go through CDec under the thread's current culture,
        ' so "150.000" means 150000 only where the dot groups thousands; the en-US test types
        ' "150". All rates are "1" and the decimal counts are 0.
        Return Tabla("importe,CodMoneda,CodTipoCobro,cotizacion1,cotizacion2,cotizacion1hoy,cotizacion2hoy,cotizacion1recibohoy,cotizacion2recibohoy,importeMonedaPrincipal,SaldoFC,DecimalMonedaPrincipal,CantidadDecimales",
            importes.Select(Function(i) New Object() {i, emp.Moneda, forma, "1", "1", "1", "1", "1", "1", CDec(i), CDec(i), 0, 0}).ToArray())
    End Function

    ' Instalments to collect: {Codventa or note code, CodPagare (0 for a sale), Cuota, Importe, impRecibo}.
    Private Function Cuotas(ByVal ParamArray filas As Object()()) As DataTable
        ' Each caller row expands to ten columns with the company currency, rate 1, 0 decimals and
        ' SALDOMONEDAPRINCIPAL equal to Importe. Tests of Insertar and Modificar pass impRecibo 0,
        ' and the amount spreads over the rows in order. Tests of Insertar_Recibo and
        ' Modificar_Recibo pass the part of each instalment the receipt pays. Cuotas() gives an
        ' empty table, which is how a receipt is made unapplied.
        Return Tabla("Codventa,CodPagare,Cuota,CODMONEDA,COTIZACIONDEBITO,Importe,SALDOMONEDAPRINCIPAL,CotizacionDia,CantidadDecimales,impRecibo",
            filas.Select(Function(f) New Object() {CLng(f(0)), CLng(f(1)), CInt(f(2)), emp.Moneda, 1D, CDec(f(3)), CDec(f(3)), 1D, 0, CDec(f(4))}).ToArray())
    End Function

    Private Function Cheques(ByVal importe As String) As DataTable
        ' Besides the cheque line, it inserts a bank and a cheque state with the fixed code 7. The
        ' first test then expects that code in CHEQUERECIBIDO.CODESTADO. Because the state code is
        ' fixed, a test calls this at most once.
        Dim banco As Long = Nuevo("BANCO", "CODBANCO")
        Ejecutar("INSERT INTO BANCO (CODBANCO, NUMBANCO, DESBANCO) VALUES (@p0, 'B1', 'BANCO NACIONAL')", banco)
        Ejecutar("INSERT INTO ESTADOCHEQUE (CODESTADO, CODEMPRESA, NUMESTADO, DESESTADO) VALUES (@p0, @p1, '0', 'PENDIENTE')", 7, emp.Codigo)
        Return Tabla("importe,cotizacion1,cotizacion2,codmoneda,codTipoFP,numerocheque,codbanco,Vencimiento,librador",
                     New Object() {importe, "1", "1", emp.Moneda, forma, "CH-778", banco, "20/12/2026", "ANA BENITEZ"})
    End Function

    Private Function Tarjetas(ByVal importe As String) As DataTable
        ' A card type "VISA" whose description DsCargarTarjeta is expected to join onto the card
        ' line.
        Dim tipo As Long = Nuevo("TIPOTARJETA", "CODTARJETA")
        Ejecutar("INSERT INTO TIPOTARJETA (CODTARJETA, CODEMPRESA, NUMTIPOTARJE, DESTARJETA) VALUES (@p0, @p1, 'V', 'VISA')", tipo, emp.Codigo)
        Return Tabla("importe,cotizacion1,cotizacion2,codmoneda,codTipoFP,codTarjeta,numeroTarjeta", New Object() {importe, "1", "1", emp.Moneda, forma, tipo, "4111"})
    End Function

    Private Function Notas(ByVal importe As String) As DataTable
        ' The credit note uses the credit-sale voucher type and number "NC-12", which the first
        ' test finds in NOTACREDITO.NUMNOTACREDITO.
        Return Tabla("importe,cotizacion1,cotizacion2,codmoneda,codTipoFP,codTipCom,NroCredito", New Object() {importe, "1", "1", emp.Moneda, forma, factura, "NC-12"})
    End Function

    Private Function Definidos(ByVal importe As String) As DataTable
        ' An other-form line with description "CANJE", read back from DEFINIDOS and through
        ' DsCargarDefinido.
        Return Tabla("importe,cotizacion1,cotizacion2,codmoneda,codTipoFP,DesDefinido", New Object() {importe, "1", "1", emp.Moneda, forma, "CANJE"})
    End Function

    Private Function Cobrar(ByVal formasCobro As DataTable, ByVal det As DataTable, Optional ByVal cheques As DataTable = Nothing, Optional ByVal tarjetas As DataTable = Nothing,
                            Optional ByVal notas As DataTable = Nothing, Optional ByVal definidos As DataTable = Nothing) As Long
        ' Wraps Insertar with number "0001", discount 0, rates "1", the shared client and
        ' collector, and 0 for the last numeric arguments. Unused detail tables become Vacia(). It
        ' returns the receipt code, and the test with a non-numeric cheque expects 0 on failure.
        Return cob.Insertar(emp.Usuario, emp.Sucursal, emp.Codigo, recibo, "0001", "0", Fecha, 0D, emp.Moneda, "1", "1", cliente, emp.Cobrador,
                            formasCobro, det, If(cheques, Vacia()), If(tarjetas, Vacia()), If(notas, Vacia()), If(definidos, Vacia()), 0, 0D, Fecha)
    End Function

    Private Function CobrarRecibo(ByVal numero As String, ByVal importe As String, ByVal formasCobro As DataTable, ByVal det As DataTable, ByVal billetes As DataTable) As Long
        ' Same fixed values as Cobrar, plus the receipt total as text and the banknote breakdown.
        ' The number given here is expected to end up in NUMERORECIBO.ULTIMO.
        Return cob.Insertar_Recibo(emp.Usuario, emp.Sucursal, emp.Codigo, recibo, numero, "0", Fecha, 0D, emp.Moneda, "1", "1", cliente, emp.Cobrador,
                                   formasCobro, det, Vacia(), Vacia(), Vacia(), Vacia(), 0, 0D, Fecha, importe, billetes)
    End Function

    Private Function Billetes(ByVal ParamArray filas As Object()()) As DataTable
        ' Rows are {LINEACOBRO, CODBILLETE, CANTIDAD, VALOR}. Billetes() with no rows still has
        ' the columns.
        Return Tabla("LINEACOBRO,CODBILLETE,CANTIDAD,VALOR", filas)
    End Function

    Private Function Billete(ByVal descripcion As String) As Long
        ' A banknote type numbered "B" plus its code. DsRecorrerBilletes is expected to return its
        ' description as BILLETE.
        Dim cod As Long = Nuevo("BILLETES", "CODBILLETE")
        Ejecutar("INSERT INTO BILLETES (CODBILLETE, NUMBILLETE, DESBILLETE) VALUES (@p0, @p1, @p2)", cod, "B" & cod, descripcion)
        Return cod
    End Function

    Private Shared Function SaldoCuota(ByVal venta As Long, ByVal cuota As Integer) As Decimal
        ' CDec of the scalar. If the row does not exist, CDec(Nothing) gives 0, so a missing
        ' instalment reads as fully paid.
        Return CDec(Ejecutar("SELECT SALDOCUOTA FROM FACTURACOBRAR WHERE CODVENTA = @p0 AND CODNUMEROCUOTA = @p1", venta, cuota))
    End Function

    Private Shared Function SaldoPagare(ByVal pag As Long, ByVal cuota As Integer) As Decimal
        Return CDec(Ejecutar("SELECT SALDO FROM PAGARECUOTAS WHERE CODPAGARE = @p0 AND NUMEROCUOTA = @p1", pag, cuota))
    End Function

    Private Shared Function Cuenta(ByVal tabla As String, ByVal cod As Long) As Integer
        ' Counts rows carrying a receipt code in any table with a CODCOBRANZA column. The table
        ' name is concatenated into the SQL and only ever receives the literal names used in the
        ' tests.
        Return CInt(Ejecutar("SELECT COUNT(*) FROM " & tabla & " WHERE CODCOBRANZA = @p0", cod))
    End Function

    ' ---- J1 record a receipt

    <Fact>
    Public Sub Insertar_PagaDosCuotasYGuardaLosMediosDePago()
        ' Two instalments of 100000, collected with cash 150000 plus a cheque, card, credit note
        ' and other form. The cash amount alone is applied: instalment 1 takes 100000 and
        ' instalment 2 takes 50000, leaving 50000.
        Dim venta As Long = NuevaVenta(100000D, 100000D)
        Dim det As DataTable = Cuotas(New Object() {venta, 0, 1, 100000D, 0D}, New Object() {venta, 0, 2, 100000D, 0D})
        ' Nuevo inserts nothing here, so the receipt is expected to take exactly the code Nuevo
        ' reports as next.
        Dim esperado As Long = Nuevo("COBRANZAS", "CODCOBRANZA")
        Dim cod As Long = Cobrar(Formas("150.000"), det, Cheques("20.000"), Tarjetas("30.000"), Notas("5.000"), Definidos("1.000"))
        Assert.Equal(esperado, cod)
        ' Every condition must hold for the row to be found, including SALDOCOBRO equal to
        ' IMPORTECOBRO and the date in ISO form. Otherwise the scalar is Nothing, CDec gives 0 and
        ' the assertion fails.
        Assert.Equal(150000D, CDec(Ejecutar("SELECT IMPORTECOBRO FROM COBRANZAS WHERE CODCOBRANZA = @p0 AND SALDOCOBRO = IMPORTECOBRO AND FECHACOBRO = '2026-11-10'", cod)))
        Assert.Equal(0D, SaldoCuota(venta, 1))
        Assert.Equal(50000D, SaldoCuota(venta, 2))
        Assert.Equal(150000D, CDec(Ejecutar("SELECT SUM(IMPORTE) FROM FACTURAAFECTADA WHERE CODCOBRANZA = @p0", cod)))
        ' Insertar writes the remaining balance of each instalment back into det's Importe column:
        ' 100000 − 100000 = 0 and 100000 − 50000 = 50000.
        Assert.Equal({0D, 50000D}, det.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("Importe"))).ToArray())
        ' The state 7 inserted by Cheques must be on the stored cheque, with the amount and due
        ' date taken from the cheque line.
        Assert.Equal(7D, CDec(Ejecutar("SELECT CODESTADO FROM CHEQUERECIBIDO WHERE CODCOBRANZA = @p0 AND IMPORTE = 20000 AND FECHAVCTO = '2026-12-20'", cod)))
        Assert.Equal(1, CInt(Ejecutar("SELECT COUNT(*) FROM TARJETA WHERE CODCOBRANZA = @p0 AND IMPORTE = 30000 AND ESTADO = 0", cod)))
        Assert.Equal(1, CInt(Ejecutar("SELECT COUNT(*) FROM NOTACREDITO WHERE CODCOBRANZA = @p0 AND IMPORTE = 5000 AND NUMNOTACREDITO = 'NC-12'", cod)))
        Assert.Equal("CANJE", Ejecutar("SELECT DESDEFINIDO FROM DEFINIDOS WHERE CODCOBRANZA = @p0", cod))
    End Sub

    <Fact>
    Public Sub Insertar_Recibo_NumeraPagaDosCuotasDePagareYGuardaLosBilletes()
        ' The counter starts at "0000009". Saving receipt "0000010" must move ULTIMO to that
        ' number.
        Ejecutar("INSERT INTO NUMERORECIBO (CODEMPRESA, CODCOMPROBANTE, CODCOBRADOR, ULTIMO) VALUES (@p0, @p1, @p2, '0000009')", emp.Codigo, recibo, emp.Cobrador)
        Dim pag As Long = NuevoPagare(60000D, 60000D)
        Dim b50 As Long = Billete("CINCUENTA MIL")
        ' The two note rows carry impRecibo 60000 and 40000, together the 100000 of the receipt.
        ' Instalment 1 drops to 0, instalment 2 to 20000, and the note header to 120000 − 100000 =
        ' 20000. Two banknotes of 50000 are one row with CANTIDAD 2.
        Dim cod As Long = CobrarRecibo("0000010", "100.000", Formas("100.000"), Cuotas(New Object() {pag, pag, 1, 60000D, 60000D}, New Object() {pag, pag, 2, 60000D, 40000D}),
                                       Billetes(New Object() {0, b50, 2, "50.000"}))
        Assert.True(cod > 0)
        Assert.Equal("0000010", Ejecutar("SELECT ULTIMO FROM NUMERORECIBO WHERE CODEMPRESA = @p0", emp.Codigo))
        ' The receipt balance stays at its full 100000 even though the note instalments were paid
        ' by the same call.
        Assert.Equal(100000D, CDec(Ejecutar("SELECT SALDORECIBO FROM COBRANZAS WHERE CODCOBRANZA = @p0 AND IMPORTERECIBO = 100000 AND IMPORTECOBRO = 100000", cod)))
        Assert.Equal(1, Cuenta("CAJAFACTURASCREDITO", cod))
        Assert.Equal(0D, SaldoPagare(pag, 1))
        Assert.Equal(20000D, SaldoPagare(pag, 2))
        Assert.Equal(20000D, CDec(Ejecutar("SELECT SALDOPAGARE FROM PAGARE WHERE CODPAGARE = @p0", pag)))
        ' One FACTURAAFECTADA2 row per note instalment paid, so two here.
        Assert.Equal(2, Cuenta("FACTURAAFECTADA2", cod))
        Dim leidos As DataTable = cob.DsRecorrerBilletes(cod, emp.Moneda, forma)
        Assert.Equal(1, leidos.Rows.Count)
        Assert.Equal("CINCUENTA MIL", leidos.Rows(0)("BILLETE"))
        ' The breakdown reads back as one row whose IMPORTE is CANTIDAD × VALOR = 2 × 50000.
        Assert.Equal(100000D, CDec(leidos.Rows(0)("IMPORTE")))
    End Sub

    <Fact>
    Public Sub Insertar_Recibo_ConDescuentoYVueltoConDecimales()
        ' Called directly so that a discount of 1.5 and change of 2.5 with decimals reach the
        ' header. No instalments and no banknotes are passed.
        Dim cod As Long = cob.Insertar_Recibo(emp.Usuario, emp.Sucursal, emp.Codigo, recibo, "0000011", "0", Fecha, 1.5D, emp.Moneda, "1", "1", cliente, emp.Cobrador,
                                              Formas("10.000"), Cuotas(), Vacia(), Vacia(), Vacia(), Vacia(), 0, 2.5D, Fecha, "10.000", Billetes())
        Assert.Equal(1, CInt(Ejecutar("SELECT COUNT(*) FROM COBRANZAS WHERE CODCOBRANZA = @p0 AND TOTALDESCUENTO = 1.5 AND VUELTOMR = 2.5", cod)))
    End Sub

    ' Another till saves a receipt or an application meanwhile: each job waits for it and takes the following number.
    <Fact>
    Public Sub ConOtraCajaGuardando_ReciboYAplicacionTomanElNumeroSiguiente()
        ' The code the other till writes. The first call is expected to wait and take the next
        ' one, otro + 1.
        Dim otro As Long = Nuevo("COBRANZAS", "CODCOBRANZA")
        ' Minimal COBRANZAS row with only code, currency and payment form, enough to hold the code
        ' while the receipt is saved.
        Dim cobranza As String = "INSERT INTO COBRANZAS (CODCOBRANZA, MON_CODMONEDA, CODFORCOBRO) VALUES (@p0, @p1, @p2)"
        Dim cod As Long
        MientrasOtraCajaGuarda(Sub() cod = Cobrar(Formas("10.000"), Cuotas()), cobranza, otro, emp.Moneda, forma)
        Assert.Equal(otro + 1, cod)
        ' The other till now holds otro + 2, so Insertar_Recibo is expected to take otro + 3,
        ' which cod then keeps for the applications below.
        MientrasOtraCajaGuarda(Sub() cod = CobrarRecibo("0000012", "10.000", Formas("10.000"), Cuotas(), Billetes()), cobranza, otro + 2, emp.Moneda, forma)
        Assert.Equal(otro + 3, cod)
        Dim venta As Long = NuevaVenta(10000D, 10000D)
        Dim otra As Long = Nuevo("APLICACIONRECIBO", "CODAPLICACION")
        ' The other till's applications carry receipt code 0, so they never appear among cod's
        ' applications.
        Dim aplicacion As String = "INSERT INTO APLICACIONRECIBO (CODAPLICACION, CODCOBRANZA) VALUES (@p0, 0)"
        ' Modificar applies instalment 1 while the other till holds otra, so its application
        ' should take otra + 1. Modificar_Recibo applies instalment 2 while otra + 2 is held, so
        ' it should take otra + 3.
        MientrasOtraCajaGuarda(Sub() Assert.True(cob.Modificar(cod, emp.Usuario, emp.Sucursal, emp.Codigo, recibo, "0000012", "0", Fecha, 0D, emp.Moneda, "1", "1", cliente, emp.Cobrador,
                                                               Formas("10.000"), Cuotas(New Object() {venta, 0, 1, 10000D, 0D}), Vacia(), Vacia(), Vacia(), Vacia(), 0, 0D)), aplicacion, otra)
        MientrasOtraCajaGuarda(Sub() Assert.True(cob.Modificar_Recibo(cod, emp.Usuario, emp.Sucursal, emp.Codigo, recibo, "0000012", "0", Fecha, 0D, emp.Moneda, "1", "1", cliente, emp.Cobrador,
                                                                      Formas("10.000"), Cuotas(New Object() {venta, 0, 2, 10000D, 10000D}), Vacia(), Vacia(), Vacia(), Vacia(), 0, 0D)), aplicacion, otra + 2)
        ' Sorted before comparing because the order of ReciboAplicado_Facturas rows is not what is
        ' being checked.
        Assert.Equal({otra + 1, otra + 3}, Tabla(cob.ReciboAplicado_Facturas(cod, emp.Codigo)).Rows.Cast(Of DataRow).Select(Function(r) CLng(r("CODAPLICADA"))).OrderBy(Function(c) c).ToArray())
    End Sub

    ' Under a culture with a decimal point (the users' es-PY writes a comma) the amounts keep their decimals.
    <Fact>
    Public Sub EnOtraCultura_LosImportesConDecimalesNoCambian()
        ' Five instalments of 100.5. Each of the five operations below touches one of them.
        Dim venta As Long = NuevaVenta(100.5D, 100.5D, 100.5D, 100.5D, 100.5D)
        ' One-row instalment table for instalment n with 2 decimals and impRecibo 100.5, so each
        ' call pays that instalment in full.
        Dim cuota = Function(n As Integer) Tabla("Codventa,CodPagare,Cuota,CODMONEDA,COTIZACIONDEBITO,Importe,SALDOMONEDAPRINCIPAL,CotizacionDia,CantidadDecimales,impRecibo",
                                                 New Object() {venta, 0L, n, emp.Moneda, 1D, 100.5D, 100.5D, 1D, 2, 100.5D})
        ' An unapplied receipt made before the culture changes. "150" carries no separator, so it
        ' reads the same under either culture.
        Dim cod As Long = CobrarRecibo("0000013", "150", Formas("150"), Cuotas(), Billetes())
        ' Instalment 5 is zeroed first so that Eliminar has a paid amount to return to it.
        Ejecutar("UPDATE FACTURACOBRAR SET SALDOCUOTA = 0 WHERE CODVENTA = @p0 AND CODNUMEROCUOTA = 5", venta)
        ' Under en-US, Insertar, Insertar_Recibo, Modificar and Modificar_Recibo each pay one of
        ' instalments 1 to 4 down to 0. Eliminar gives 100.5 back to instalment 5. The final
        ' balances must be {0, 0, 0, 0, 100.5}.
        EnCultura(New Globalization.CultureInfo("en-US"), Sub()
                               Assert.True(Cobrar(Formas("150"), cuota(1)) > 0)
                               Assert.True(CobrarRecibo("0000014", "150", Formas("150"), cuota(2), Billetes()) > 0)
                               Assert.True(cob.Modificar(cod, emp.Usuario, emp.Sucursal, emp.Codigo, recibo, "0000013", "0", Fecha, 0D, emp.Moneda, "1", "1", cliente, emp.Cobrador,
                                                         Formas("150"), cuota(3), Vacia(), Vacia(), Vacia(), Vacia(), 0, 0D))
                               Assert.True(cob.Modificar_Recibo(cod, emp.Usuario, emp.Sucursal, emp.Codigo, recibo, "0000013", "0", Fecha, 0D, emp.Moneda, "1", "1", cliente, emp.Cobrador,
                                                                Formas("150"), cuota(4), Vacia(), Vacia(), Vacia(), Vacia(), 0, 0D))
                               Assert.True(cob.Eliminar(CStr(cod), Tabla("Codventa,CodPagare,Cuota,Importe", New Object() {venta, 0L, 5, 100.5D})))
                           End Sub)
        Assert.Equal({0D, 0D, 0D, 0D, 100.5D}, Enumerable.Range(1, 5).Select(Function(n) SaldoCuota(venta, n)).ToArray())
    End Sub

    ' Guaranies over a dollar instalment: the money goes to the instalment's currency at its rate.
    <Fact>
    Public Sub Insertar_EnGuaraniesSobreUnaCuotaEnDolares_ConvierteAlCambio()
        Dim dolar As Long = Nuevo("MONEDA", "CODMONEDA")
        ' A second currency for the company, used only by this test's sale.
        Ejecutar("INSERT INTO MONEDA (CODMONEDA, DESMONEDA, CODEMPRESA) VALUES (@p0, 'DOLARES', @p1)", dolar, emp.Codigo)
        Dim venta As Long = NuevaVenta(20.5D)
        ' The sale moves to that currency at rate 7000. Its 20.5 instalment is worth 20.5 × 7000 =
        ' 143500 in the company currency, the value given as SALDOMONEDAPRINCIPAL below.
        Ejecutar("UPDATE VENTAS SET CODMONEDA = @p0, COTIZACION1 = 7000 WHERE CODVENTA = @p1", dolar, venta)
        Dim det As DataTable = Tabla("Codventa,CodPagare,Cuota,CODMONEDA,COTIZACIONDEBITO,Importe,SALDOMONEDAPRINCIPAL,CotizacionDia,CantidadDecimales",
                                     New Object() {venta, 0L, 1, dolar, 7000D, 20.5D, 143500D, 7000D, 2})
        ' 100000 / 7000 = 14.2857…, kept to the instalment's 2 decimals as 14.29. The instalment
        ' balance becomes 20.5 − 14.29 = 6.21, and det's Importe is updated to the same.
        Dim cod As Long = Cobrar(Formas("100.000"), det)
        Assert.Equal(14.29D, CDec(Ejecutar("SELECT IMPORTE FROM FACTURAAFECTADA WHERE CODCOBRANZA = @p0", cod)))
        Assert.Equal(6.21D, SaldoCuota(venta, 1))
        Assert.Equal(6.21D, CDec(det.Rows(0)("Importe")))
    End Sub

    ' The cashier typed the same payment form on two lines: one COBRANZAS row holds the sum, and the
    ' second line goes on with the instalment the first one left.
    <Fact>
    Public Sub Insertar_LaMismaFormaEnDosLineas_SeSumaEnUnaFila()
        Dim venta As Long = NuevaVenta(100000D, 100000D)
        ' Cash lines of 100000 and 50000 on the same form. The stored row holds 150000, which pays
        ' instalment 1 in full and 50000 of instalment 2.
        Dim cod As Long = Cobrar(Formas("100.000", "50.000"), Cuotas(New Object() {venta, 0, 1, 100000D, 0D}, New Object() {venta, 0, 2, 100000D, 0D}))
        Assert.Equal(1, Cuenta("COBRANZAS", cod))
        Assert.Equal(150000D, CDec(Ejecutar("SELECT SALDOCOBRO FROM COBRANZAS WHERE CODCOBRANZA = @p0", cod)))
        Assert.Equal(0D, SaldoCuota(venta, 1))
        Assert.Equal(50000D, SaldoCuota(venta, 2))
    End Sub

    <Fact>
    Public Sub Insertar_ConImporteQueNoEsNumero_AvisaYNoDejaNada()
        Dim venta As Long = NuevaVenta(100000D)
        ' Mensajes is read before and after so the test can tell the call raised a message.
        Dim antes As Integer = Mensajes
        ' "veinte mil" cannot be read as an amount. Insertar must return 0, leave the instalment
        ' at 100000 and leave no COBRANZAS row for the company, so the header and instalment
        ' changes do not survive the failed cheque.
        Dim cod As Long = Cobrar(Formas("100.000"), Cuotas(New Object() {venta, 0, 1, 100000D, 0D}), Cheques("veinte mil"))
        Assert.Equal(0L, cod)
        Assert.True(Mensajes > antes)
        Assert.Equal(100000D, SaldoCuota(venta, 1))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM COBRANZAS WHERE CODEMPRESA = @p0", emp.Codigo)))
    End Sub

    ' ---- J2 / J4 apply a receipt to instalments, undo an application

    <Fact>
    Public Sub Modificar_AplicaUnAnticipoADosCuotasDePagare()
        ' A 90000 receipt saved with no instalments, later applied to two note instalments of
        ' 60000.
        Dim cod As Long = CobrarRecibo("0000020", "90.000", Formas("90.000"), Cuotas(), Billetes())
        Dim pag As Long = NuevoPagare(60000D, 60000D)
        ' Modificar spreads 90000 in order: instalment 1 takes 60000 to 0, and instalment 2 takes
        ' 30000 and keeps 30000. The note header drops to 120000 − 90000 = 30000 and SALDOCOBRO to
        ' 0.
        Assert.True(cob.Modificar(cod, emp.Usuario, emp.Sucursal, emp.Codigo, recibo, "0000020", "0", Fecha, 0D, emp.Moneda, "1", "1", cliente, emp.Cobrador,
                                  Formas("90.000"), Cuotas(New Object() {pag, pag, 1, 60000D, 0D}, New Object() {pag, pag, 2, 60000D, 0D}), Vacia(), Vacia(), Vacia(), Vacia(), 0, 0D))
        Assert.Equal(0D, CDec(Ejecutar("SELECT SALDOCOBRO FROM COBRANZAS WHERE CODCOBRANZA = @p0", cod)))
        Assert.Equal(0D, SaldoPagare(pag, 1))
        Assert.Equal(30000D, SaldoPagare(pag, 2))
        Assert.Equal(30000D, CDec(Ejecutar("SELECT SALDOPAGARE FROM PAGARE WHERE CODPAGARE = @p0", pag)))
        ' The application rows carry the note code in TIPOAFECTADO and the receipt date in ISO
        ' form. There is one distinct CODAFECTADA per instalment.
        Assert.Equal(2, CInt(Ejecutar("SELECT COUNT(DISTINCT CODAFECTADA) FROM APLICACIONRECIBO WHERE CODCOBRANZA = @p0 AND TIPOAFECTADO = @p1 AND FECHAAPLICACION = '2026-11-10'", cod, pag)))
        Dim filas As DataTable = Tabla(cob.ReciboAplicado_Pagare(cod, emp.Codigo))
        ' Ordered by instalment number, the applied amounts are 60000 and 30000, matching the
        ' spread above.
        Assert.Equal({60000D, 30000D}, filas.Rows.Cast(Of DataRow).OrderBy(Function(r) r("CODNUMEROCUOTA")).Select(Function(r) CDec(r("IMPORTEPAGARE"))).ToArray())
    End Sub

    <Fact>
    Public Sub Modificar_Recibo_YEliminarAplicacionRecibo_DevuelvenLosSaldos()
        Dim cod As Long = CobrarRecibo("0000030", "150.000", Formas("150.000"), Cuotas(), Billetes())
        Dim venta As Long = NuevaVenta(100000D, 100000D)
        ' impRecibo 100000 and 50000 use the whole 150000, so SALDORECIBO plus SALDOCOBRO must
        ' come to 0. The instalments are left at 0 and 50000.
        Assert.True(cob.Modificar_Recibo(cod, emp.Usuario, emp.Sucursal, emp.Codigo, recibo, "0000030", "0", Fecha, 0D, emp.Moneda, "1", "1", cliente, emp.Cobrador,
                                         Formas("150.000"), Cuotas(New Object() {venta, 0, 1, 100000D, 100000D}, New Object() {venta, 0, 2, 100000D, 50000D}), Vacia(), Vacia(), Vacia(), Vacia(), 0, 0D))
        Assert.Equal(0D, CDec(Ejecutar("SELECT SALDORECIBO + SALDOCOBRO FROM COBRANZAS WHERE CODCOBRANZA = @p0", cod)))
        Assert.Equal(0D, SaldoCuota(venta, 1))
        Assert.Equal(50000D, SaldoCuota(venta, 2))

        ' The screen reads the application back and hands its rows to EliminarAplicacionRecibo.
        Dim aplicadas As DataTable = Tabla(cob.ReciboAplicado_Facturas(cod, emp.Codigo))
        Assert.Equal(2, aplicadas.Rows.Count)
        ' The rebuilt rows put CODAPLICADA in both CodAplicada and Codaplica, the applied
        ' IMPORTEDEBITO as Importe, and 0 as CodPagare because the debts are sale instalments.
        Dim det As DataTable = Tabla("CodAplicada,Codaplica,Importe,CodPagare,Codventa,Cuota",
            aplicadas.Rows.Cast(Of DataRow).Select(Function(r) New Object() {CLng(r("CODAPLICADA")), CLng(r("CODAPLICADA")), CDec(r("IMPORTEDEBITO")), 0L, CLng(r("CODVENTA")), CInt(r("CODNUMEROCUOTA"))}).ToArray())
        ' Undoing must give 100000 back to instalment 1 and 50000 to instalment 2, return the
        ' receipt balance to 150000, and remove every application and FACTURAAFECTADA row of the
        ' receipt.
        Assert.True(cob.EliminarAplicacionRecibo(CStr(cod), det, emp.Codigo))
        Assert.Equal(100000D, SaldoCuota(venta, 1))
        Assert.Equal(100000D, SaldoCuota(venta, 2))
        Assert.Equal(150000D, CDec(Ejecutar("SELECT SALDORECIBO FROM COBRANZAS WHERE CODCOBRANZA = @p0", cod)))
        Assert.Equal(0, Cuenta("APLICACIONRECIBO", cod))
        Assert.Equal(0, Cuenta("FACTURAAFECTADA", cod))
    End Sub

    ' Two payment forms over one instalment: the second one only pays what the first one left of it.
    <Fact>
    Public Sub Modificar_Recibo_ConDosFormas_NoVuelveAAplicarLoQueCubrioLaPrimera()
        Dim cod As Long = CobrarRecibo("0000031", "150.000", Formas("150.000"), Cuotas(), Billetes())
        Dim venta As Long = NuevaVenta(100000D)
        ' One instalment of 100000 against forms of 60000 and 90000. The first form pays 60000 and
        ' the second pays only the 40000 left, so 90000 − 40000 = 50000 stays on the receipt.
        Assert.True(cob.Modificar_Recibo(cod, emp.Usuario, emp.Sucursal, emp.Codigo, recibo, "0000031", "0", Fecha, 0D, emp.Moneda, "1", "1", cliente, emp.Cobrador,
                                         Formas("60.000", "90.000"), Cuotas(New Object() {venta, 0, 1, 100000D, 100000D}), Vacia(), Vacia(), Vacia(), Vacia(), 0, 0D))
        Assert.Equal(50000D, CDec(Ejecutar("SELECT SALDOCOBRO FROM COBRANZAS WHERE CODCOBRANZA = @p0", cod)))
        Assert.Equal(0D, SaldoCuota(venta, 1))
    End Sub

    ' ---- J3 delete a receipt, J5 cancel a sale

    <Fact>
    Public Sub Eliminar_DevuelveLosSaldosYBorraElRecibo()
        Dim venta As Long = NuevaVenta(100000D, 100000D)
        ' Pays instalment 1 in full and 50000 of instalment 2, with banknotes of 100000 and 50000
        ' recorded in the breakdown.
        Dim cod As Long = CobrarRecibo("0000040", "150.000", Formas("150.000"), Cuotas(New Object() {venta, 0, 1, 100000D, 100000D}, New Object() {venta, 0, 2, 100000D, 50000D}),
                                       Billetes(New Object() {0, Billete("CIEN MIL"), 1, "100.000"}, New Object() {0, Billete("CINCUENTA MIL"), 1, "50.000"}))
        Assert.Equal(0D, SaldoCuota(venta, 1))
        Assert.Equal(50000D, SaldoCuota(venta, 2))
        ' A payroll movement and an employee link tied to the receipt through FACTURAAFECTADARRHH
        ' by the movement number. Deleting the receipt is expected to remove the movement as well.
        Dim movi As Long = Nuevo("MOVISUELDO", "CODMOVI")
        Ejecutar("INSERT INTO MOVISUELDO (CODMOVI, NUMMOVI) VALUES (@p0, @p1)", movi, "M" & movi)
        Ejecutar("INSERT INTO MOVISUELDODETALLE (CODMOVI, CODEMPLEADO) VALUES (@p0, 5)", movi)
        Ejecutar("INSERT INTO FACTURAAFECTADARRHH (CODCOBRANZA, CODEMPLEADO, NUMMOVI) VALUES (@p0, 5, @p1)", cod, "M" & movi)
        ' The amount each instalment received, which Eliminar adds back: 0 + 100000 and 50000 +
        ' 50000 bring both to 100000.
        Dim pagadas As DataTable = Tabla("Codventa,CodPagare,Cuota,Importe", New Object() {venta, 0L, 1, 100000D}, New Object() {venta, 0L, 2, 50000D})
        Assert.True(cob.Eliminar(CStr(cod), pagadas))
        Assert.Equal(100000D, SaldoCuota(venta, 1))
        Assert.Equal(100000D, SaldoCuota(venta, 2))
        ' The receipt header, its applied instalments, its till row, its banknote breakdown and
        ' its payroll link must all be gone.
        For Each tabla As String In {"COBRANZAS", "FACTURAAFECTADA", "CAJAFACTURASCREDITO", "DESGLOSEBILLETE", "FACTURAAFECTADARRHH"}
            Assert.Equal(0, Cuenta(tabla, cod))
        Next
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM MOVISUELDO WHERE CODMOVI = @p0", movi)))
    End Sub

    ' An applied receipt is deleted: its applications go with it, so none is left on a code that a later one takes.
    <Fact>
    Public Sub Eliminar_UnReciboAplicado_BorraSusAplicaciones()
        Dim venta As Long = NuevaVenta(100000D)
        Dim cod As Long = CobrarRecibo("0000041", "100.000", Formas("100.000"), Cuotas(), Billetes())
        ' The unapplied receipt is applied in full to the sale's single instalment before it is
        ' deleted.
        Assert.True(cob.Modificar_Recibo(cod, emp.Usuario, emp.Sucursal, emp.Codigo, recibo, "0000041", "0", Fecha, 0D, emp.Moneda, "1", "1", cliente, emp.Cobrador,
                                         Formas("100.000"), Cuotas(New Object() {venta, 0, 1, 100000D, 100000D}), Vacia(), Vacia(), Vacia(), Vacia(), 0, 0D))
        Assert.True(cob.Eliminar(CStr(cod), Tabla("Codventa,CodPagare,Cuota,Importe", New Object() {venta, 0L, 1, 100000D})))
        Assert.Equal(0, Cuenta("APLICACIONRECIBO", cod))
    End Sub

    <Fact>
    Public Sub anular_DevuelveElStockBorraLasCuotasYAnulaLaVenta()
        Dim venta As Long = NuevaVenta(100000D, 100000D)
        Dim producto As Long = Nuevo("PRODUCTOSUCURSAL", "CODPRODUCTO")
        ' Stock starts at 10 in the shared branch.
        Ejecutar("INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, CANTIDAD) VALUES (@p0, @p1, 10)", producto, emp.Sucursal)
        ' The product quantity is text with a decimal comma, "2,5", and is added back to stock: 10
        ' + 2.5 = 12.5. Only instalment 1 is listed, yet the test expects no FACTURACOBRAR rows
        ' left for the sale and ESTADO 1.
        Assert.True(cob.anular(venta, emp.Sucursal, Tabla("Codproducto,cantidad", New Object() {producto, "2,5"}), Tabla("Cuota", New Object() {1})))
        Assert.Equal(12.5D, CDec(Ejecutar("SELECT CANTIDAD FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = @p0", producto)))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM FACTURACOBRAR WHERE CODVENTA = @p0", venta)))
        Assert.Equal(1, CInt(Ejecutar("SELECT ESTADO FROM VENTAS WHERE CODVENTA = @p0", venta)))
    End Sub

    ' ---- J6 browse receipts, read a header

    <Fact>
    Public Sub DsRecorrerCodigo_DsRecorrerDescripcion_YdtCobranzasAnular_LeenElRecibo()
        ' The only receipt of this test, so the code browse below is expected to return exactly
        ' one row.
        Dim cod As Long = CobrarRecibo("0000050", "80.000", Formas("80.000"), Cuotas(), Billetes())
        Dim codigos As DataRowCollection = cob.DsRecorrerCodigo(emp.Codigo, "0", "1").Tables(0).Rows
        Assert.Equal(1, codigos.Count)
        Assert.Equal(CDec(cod), CDec(codigos(0)("CODCOBRANZA")))
        Dim cab As DataRow = cob.DsRecorrerDescripcion(cod, emp.Codigo).Tables(0).Rows(0)
        Assert.Equal("0000050", cab("NUMCOMPROBANTE"))
        ' FECHACOBRO comes back as the same day/month/year text that was passed in.
        Assert.Equal(Fecha, cab("FECHACOBRO"))
        Assert.Equal(80000D, CDec(cab("IMPORTEMONEDARECIBO1")))
        ' The client name is read back joined as surname, comma, given name, and the collector
        ' description is built from emp's collector code.
        Assert.Equal("BENITEZ, ANA", cab("NOMBRECLIENTE"))
        Assert.Equal("COBRADOR " & emp.Cobrador, cab("DESCOBRADOR"))
        Assert.Equal("RECIBO", cab("DESCOMPROBANTE"))
        ' The table for cancelling a receipt is named "COBRANZA" and carries the untouched receipt
        ' balance of 80000.
        Dim anular As DataTable = cob.dtCobranzasAnular(cod)
        Assert.Equal("COBRANZA", anular.TableName)
        Assert.Equal(80000D, CDec(anular.Rows(0)("SALDORECIBO")))
    End Sub

    ' ---- J7 receipt detail views

    <Fact>
    Public Sub LecturasDelRecibo_DevuelvenCuotasYMediosDePago()
        Dim venta As Long = NuevaVenta(100000D)
        Dim pag As Long = NuevoPagare(40000D)
        ' 100000 for the sale instalment plus 40000 for the note instalment use the 140000 cash
        ' line. The other four forms are attached to the same receipt.
        Dim cod As Long = Cobrar(Formas("140.000"), Cuotas(New Object() {venta, 0, 1, 100000D, 0D}, New Object() {pag, pag, 1, 40000D, 0D}), Cheques("20.000"), Tarjetas("30.000"), Notas("5.000"), Definidos("1.000"))
        Dim formasCobro As DataTable = Tabla(cob.Cobranzas_FormaCobro(cod, emp.Codigo))
        ' All forms share one payment form, and a single row comes back carrying the cheque number
        ' and its due date as text.
        Assert.Equal(1, formasCobro.Rows.Count)
        Assert.Equal("EFECTIVO", formasCobro.Rows(0)("DESFORCOBRO"))
        Assert.Equal("CH-778", formasCobro.Rows(0)("NUMCHEQUE"))
        Assert.Equal("20/12/2026", formasCobro.Rows(0)("FECHAVCTO"))
        Dim facturas As DataTable = Tabla(cob.Cobranzas_FacturaAfectada(cod, emp.Codigo))
        Assert.Equal(100000D, CDec(facturas.Rows(0)("IMPORTEDEBITO")))
        Assert.Equal("001-001-" & venta, facturas.Rows(0)("NUMVENTA"))
        Dim pagares As DataTable = Tabla(cob.Cobranzas_PagareAfectado(cod, emp.Codigo))
        Assert.Equal(40000D, CDec(pagares.Rows(0)("IMPORTEPAGARE")))
        Assert.Equal("P-" & pag, pagares.Rows(0)("NUMPAGARE"))
        ' Each DsCarga read takes receipt, currency, form and company and returns its line with
        ' the joined description: bank, card type, voucher type or other-form text.
        Assert.Equal("BANCO NACIONAL", cob.DsCargarCheque(cod, emp.Moneda, forma, emp.Codigo).Tables(0).Rows(0)("DESBANCO"))
        Assert.Equal("VISA", cob.DsCargarTarjeta(cod, emp.Moneda, forma, emp.Codigo).Tables(0).Rows(0)("DESTARJETA"))
        Assert.Equal("FACTURA CREDITO", cob.DsCargarNCredito(cod, emp.Moneda, forma, emp.Codigo).Tables(0).Rows(0)("DESCOMPROBANTE"))
        Assert.Equal("CANJE", cob.DsCargarDefinido(cod, emp.Moneda, forma, emp.Codigo).Tables(0).Rows(0)("DESDEFINIDO"))
    End Sub

    <Fact>
    Public Sub LecturasDelRecibo_CierranSuConexionConElLector()
        Dim cod As Long = Cobrar(Formas("10.000"), Cuotas())
        ' Six reads, each result fully read through Tabla. The test allows up to two connections
        ' left open afterwards.
        Assert.InRange(ConexionesDejadas(Sub()
                                             Tabla(cob.Cobranzas_FormaCobro(cod, emp.Codigo))
                                             Tabla(cob.Cobranzas_FacturaAfectada(cod, emp.Codigo))
                                             Tabla(cob.Cobranzas_PagareAfectado(cod, emp.Codigo))
                                             Tabla(cob.ReciboAplicado_Facturas(cod, emp.Codigo))
                                             Tabla(cob.ReciboAplicado_Pagare(cod, emp.Codigo))
                                             Tabla(cob.Debitos_Cliente(cliente, emp.Codigo, emp.Moneda))
                                         End Sub), 0, 2)
    End Sub

    ' ---- J8 withholdings

    <Fact>
    Public Sub Retenciones_DelRecibo()
        Dim cod As Long = Cobrar(Formas("10.000"), Cuotas())
        ' A withholding voucher R-1 for 3000 is tied to the receipt through COBRORETEN with the
        ' receipt's currency and form. One type row for 30 percent and 3000 sits under it.
        Dim reten As Long = Nuevo("COBRORETENCION", "CODCOMPRARETEN")
        Dim tipo As Long = Nuevo("TIPORETENCION", "CODTIPORETEN")
        Ejecutar("INSERT INTO COBRORETENCION (CODCOMPRARETEN, CODEMPRESA, NUMCOMPRARETEN, FECHA, IMPORTE) VALUES (@p0, @p1, 'R-1', @p2, 3000)", reten, emp.Codigo, New Date(2026, 11, 10))
        Ejecutar("INSERT INTO COBRORETEN (CODCOBRANZA, CODCOMPRARETEN, CODMONEDA, CODFORCOBRO) VALUES (@p0, @p1, @p2, @p3)", cod, reten, emp.Moneda, forma)
        Ejecutar("INSERT INTO TIPORETENCION (CODTIPORETEN, NUMTIPORETEN, DESTIPORETEN) VALUES (@p0, 'IVA', 'RETENCION IVA')", tipo)
        Ejecutar("INSERT INTO COBROTIPORETEN (CODCOMPRARETEN, CODTIPORETEN, CODEMPRESA, PORCENTAJE, IMPORTE) VALUES (@p0, @p1, @p2, 30, 3000)", reten, tipo, emp.Codigo)
        ' DsRecorrerCodigoReten finds the voucher from the receipt code. DsRecorrerRetencion lists
        ' its types from the voucher code.
        Dim cab As DataRow = cob.DsRecorrerCodigoReten(cod, emp.Codigo).Tables(0).Rows(0)
        Assert.Equal("R-1", cab("NUMCOMPRARETEN"))
        Assert.Equal(CDec(forma), CDec(cab("CODFORCOBRO")))
        Dim tipos As DataRow = cob.DsRecorrerRetencion(reten, emp.Codigo).Tables(0).Rows(0)
        Assert.Equal("RETENCION IVA", tipos("DESTIPORETEN"))
        Assert.Equal(3000D, CDec(tipos("IMPORTE")))
    End Sub

    ' ---- J9 what the client owes

    <Fact>
    Public Sub Debitos_LoQueDebeElCliente()
        Dim venta As Long = NuevaVenta(100000D, 100000D)
        Dim pag As Long = NuevoPagare(40000D, 40000D)
        ' Zeroing sale instalment 1 removes it from what the client owes.
        Ejecutar("UPDATE FACTURACOBRAR SET SALDOCUOTA = 0 WHERE CODVENTA = @p0 AND CODNUMEROCUOTA = 1", venta)
        Dim debitos As DataTable = Tabla(cob.Debitos_Cliente(cliente, emp.Codigo, emp.Moneda))
        ' Only instalments with balance appear, in due-date order. Note instalment 1 falls due
        ' before sale instalment 2, which falls due before note instalment 2. DEBITO is "P" for a
        ' note and "D" for a sale, joined to the instalment number.
        Assert.Equal({"P1", "D2", "P2"}, debitos.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DEBITO")) & CStr(r("CODNUMEROCUOTA"))).ToArray())
        Assert.Equal("15/11/2026", debitos.Rows(0)("FECHAVENCIMIENTO"))
        ' The sale totals 200000 with 100000 still owed after instalment 1 was zeroed, and
        ' CUOTACONSALDO is expected to read 2.
        Dim deb As DataRow = cob.Ventas_Debitos(venta, CInt(emp.Codigo)).Tables(0).Rows(0)
        Assert.Equal(100000D, CDec(deb("SALDO")))
        Assert.Equal(200000D, CDec(deb("IMPORTE")))
        Assert.Equal(2, CInt(deb("CUOTACONSALDO")))
        Assert.Equal("BENITEZ, ANA", deb("NOMBRECLIENTE"))
        ' The filter is SQL text on the alias FC. It selects both instalments of the sale.
        Dim cuotasVenta As DataTable = cob.Ventas_Debitos_Cuotas("FC.CODVENTA = " & venta, CInt(emp.Codigo)).Tables(0)
        Assert.Equal(2, cuotasVenta.Rows.Count)
        Assert.Equal("01/12/2026", cuotasVenta.Select("CODNUMEROCUOTA = 2")(0)("FECHAVCTO"))    ' ordered by sale only
        Dim p As DataRow = cob.Pagares(pag, emp.Codigo).Tables(0).Rows(0)
        ' Both note instalments are unpaid, so the note still owes 2 × 40000 = 80000.
        Assert.Equal(80000D, CDec(p("SALDOMONEDAPRINCIPAL")))
        Assert.Equal(1, CInt(p("CUOTACONSALDO")))
        ' Instalment 2 of the note, due one month after the first, with its full 40000
        ' outstanding.
        Dim c As DataRow = cob.PAGARE_CUOTAS(pag, 2, emp.Codigo).Tables(0).Rows(0)
        Assert.Equal("15/12/2026", c("FECHAVCTO"))
        Assert.Equal(40000D, CDec(c("SALDO")))
    End Sub
End Class
