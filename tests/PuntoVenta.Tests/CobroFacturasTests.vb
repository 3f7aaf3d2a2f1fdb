''' <summary>
''' Tests the cash receipt of invoices in SentCobroFacturas.CobroFacturas against a company, till,
''' four payment forms, bank, card type, client and two invoices that each test instance creates for
''' itself, so no two tests share rows. Cobrar passes Insertar the same tables the screen fills:
''' invoices, payment lines keyed by Linea, and cheque, card and note rows that point at a line.
''' Ingreso then finds the saved receipt by till and company, and Filas counts its rows in each
''' detail table. The tests cover saving, reading back through the DsRecorrer methods, deleting, a
''' cheque on a line that does not exist, a second till saving at the same time, and whether reads
''' leave connections open.
''' </summary>
Public Class CobroFacturasTests
    Private ReadOnly emp As New Empresa
    Private ReadOnly cobro As New SentCobroFacturas.CobroFacturas
    ''' <summary>
    ''' Field initialisers run in declaration order before Sub New, so emp already exists when the
    ''' till and the payment forms are made for it.
    ''' </summary>
    Private ReadOnly caja As Long = NuevaCaja(emp, "CF1")
    Private ReadOnly efectivo As Long = NuevaFormaCobro(emp, "EFECTIVO")
    Private ReadOnly cheque As Long = NuevaFormaCobro(emp, "CHEQUE")
    Private ReadOnly tarjeta As Long = NuevaFormaCobro(emp, "TARJETA")
    Private ReadOnly nota As Long = NuevaFormaCobro(emp, "NOTA DE CREDITO")
    ''' <summary>
    ''' Set in Sub New, because the card type and the bank need statements that cannot run in an
    ''' initialiser.
    ''' </summary>
    Private banco, visa As Long
    Private ReadOnly ventas As New List(Of Long)

    Sub New()
        banco = Nuevo("BANCO", "CODBANCO")
        Ejecutar("INSERT INTO BANCO (CODBANCO, NUMBANCO, DESBANCO) VALUES (@p0, 'B1', 'BANCO CONTINENTAL')", banco)
        ' Insertar gives the new card type's code; the assert stops every test here if it gives 0.
        visa = New SentTipoTarjeta.TipoTarjeta().Insertar(0, CInt(emp.Usuario), CStr(emp.Codigo), "V", "VISA", "0", "0", "0", "0", "0")
        Assert.NotEqual(0L, visa)
        Dim cliente As Long = Nuevo("CLIENTES", "CODCLIENTE")
        Ejecutar("INSERT INTO CLIENTES (CODCLIENTE, CODEMPRESA, NUMCLIENTE, APELLIDO, NOMBRE) VALUES (@p0, @p1, 'C1', 'PEREZ', 'JUAN')", cliente, emp.Codigo)
        Dim factura As Long = NuevoComprobante(emp, "FCO", "0")
        ' Two invoices for the same client, each 200000 taxed plus 20000 VAT, whose codes Cobrar
        ' sends as the invoices paid.
        For Each numero As String In {"001-001-0000101", "001-001-0000102"}
            Dim cod As Long = Nuevo("VENTAS", "CODVENTA")
            Ejecutar("INSERT INTO VENTAS (CODVENTA, CODEMPRESA, CODCOMPROBANTE, NUMVENTA, CODCLIENTE, CODMONEDA, COTIZACION1, COTIZACION2, " & _
                "TOTALEXENTA, TOTALGRAVADA, TOTALIVA, TOTALDESCUENTO) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, 1, 1, 0, 200000, 20000, 0)", _
                cod, emp.Codigo, factura, numero, cliente, emp.Moneda)
            ventas.Add(cod)
        Next
    End Sub

    ' The register opened for the day as the program opens it (sentAperturaCaja); returns NUMAPERTURA.
    Private Function Abrir() As Long
        ' Only the first test calls this before Cobrar; without an opening the receipt's
        ' NUMAPERTURA stays NULL, as the second test checks.
        Return CajasDePrueba.Abrir(emp, caja, 1, "10/11/2026", Saldos(emp, efectivo, "50.000"))
    End Function

    ' Both invoices paid with four forms: cash, a cheque, a card and a credit note (the screen's tables).
    ' lineaCheque is the payment line the cheque points at. Returns Insertar's result.
    Private Function Cobrar(Optional ByVal lineaCheque As Integer = 2) As Boolean
        Dim facturas As New DataTable
        facturas.Columns.Add("CodVenta", GetType(Long))
        For Each v As Long In ventas
            facturas.Rows.Add(v)
        Next
        Dim formas As New DataTable
        formas.Columns.Add("Linea", GetType(Integer))
        For Each col As String In {"CodForCobro", "CodMoneda", "Cotizacion1", "Cotizacion2", "ImporteFormaCobro"}
            formas.Columns.Add(col)
        Next
        ' Linea is the key the cheque, card and note rows refer to; a detail row whose Linea
        ' matches no payment line makes Insertar return False (see lineaCheque:=9).
        formas.PrimaryKey = {formas.Columns("Linea")}
        ' Amounts are text in es-PY form, with a dot for thousands and a comma for decimals:
        ' 100000 + 250000.50 + 80000 + 20000 = 450000.50, the sum checked in CAJAFORMACOBRO.
        formas.Rows.Add(1, efectivo, emp.Moneda, "1", "1", "100.000")
        formas.Rows.Add(2, cheque, emp.Moneda, "1", "1", "250.000,50")
        formas.Rows.Add(3, tarjeta, emp.Moneda, "1", "1", "80.000")
        formas.Rows.Add(4, nota, emp.Moneda, "1", "1", "20.000")
        Dim cheques As New DataTable
        For Each col As String In {"Linea", "CodBanco", "CodEstado", "Numero", "Vencimiento", "Librador"}
            cheques.Columns.Add(col)
        Next
        cheques.Rows.Add(lineaCheque, banco, 1, "CH-123", "20/11/2026", "JUAN PEREZ")
        Dim tarjetas As New DataTable
        For Each col As String In {"Linea", "CodTarjeta", "Numero"}
            tarjetas.Columns.Add(col)
        Next
        tarjetas.Rows.Add(3, visa, "4111")
        Dim notas As New DataTable
        For Each col As String In {"Linea", "Numero"}
            notas.Columns.Add(col)
        Next
        notas.Rows.Add(4, "NC-9")
        ' The "5000" comes back as the receipt's VUELTO, and the till, branch, user and company
        ' are the ones made for this test.
        Return cobro.Insertar("10/11/2026", emp.Moneda, "1", "1", "5000", facturas, formas, cheques, tarjetas, notas, caja, emp.Sucursal, emp.Usuario, emp.Codigo, 1)
    End Function

    Private Function Ingreso() As Long
        ' Each test has its own till, so at most one receipt matches; with none, Ejecutar gives
        ' Nothing and CLng turns it into 0.
        Return CLng(Ejecutar("SELECT CODINGRESO FROM CAJAINGRESOS WHERE NUMCAJA = @p0 AND CODEMPRESA = @p1", caja, emp.Codigo))
    End Function

    Private Function Filas(ByVal tabla As String, ByVal cod As Long, Optional ByVal condicion As String = "") As Integer
        ' condicion is appended as it stands, so it must begin with " AND ".
        Return CInt(Ejecutar("SELECT COUNT(*) FROM " & tabla & " WHERE CODINGRESO = @p0" & condicion, cod))
    End Function

    <Fact>
    Public Sub Insertar_GuardaElCobroConSusFacturasFormasYValores()
        Dim apertura As Long = Abrir()
        ' With this voucher type present the stored note takes its code as CODCOMPROBANTE; the
        ' next test shows that without one the note keeps the payment form's code.
        Dim ncredito As Long = NuevoComprobante(emp, "NCR", "1")
        Assert.True(Cobrar())
        Dim cod As Long = Ingreso()
        Assert.Equal(1, Filas("CAJAINGRESOS", cod, " AND TIPOINGRESO = 0 AND VUELTO = 5000 AND FECINGRESO = '10/11/2026' AND CODTURNO = 1"))
        Assert.Equal(CDec(apertura), CDec(Ejecutar("SELECT NUMAPERTURA FROM CAJAINGRESOS WHERE CODINGRESO = @p0", cod)))
        Assert.Equal(2, Filas("CAJAFACTURASCOBRADAS", cod))
        Assert.Equal(450000.5D, CDec(Ejecutar("SELECT SUM(IMPORTE) FROM CAJAFORMACOBRO WHERE CODINGRESO = @p0", cod)))
        Assert.Equal(1, Filas("CAJACHEQUESRECIBIDOS", cod, " AND CODFORMACOBRO = 2 AND IMPORTE = 250000.50 AND FECHAVCTO = '20/11/2026' AND NUMCHEQUE = 'CH-123'"))
        Assert.Equal(1, Filas("CAJATARJETAS", cod, " AND CODFORMACOBRO = 3 AND IMPORTE = 80000 AND ESTADO = 0 AND CODTARJETA = " & visa))
        Assert.Equal(1, Filas("CAJANOTACREDITO", cod, " AND CODFORMACOBRO = 4 AND IMPORTE = 20000 AND ESTADO = 0 AND CODCOMPROBANTE = " & ncredito))
        ' The audit row is found by the receipt's code written as text.
        Assert.Equal(1, CInt(Ejecutar("SELECT COUNT(*) FROM AUDITORIAMOVIMIENTO WHERE FORMULARIO = 'Caja - Cobro Factura Contado' AND NUMERO = @p0 " & _
            "AND CANTIDAD = '2' AND INSERTAR = 1 AND CODEMPRESA = @p1", CStr(cod), emp.Codigo)))
    End Sub

    <Fact>
    Public Sub Insertar_SinTipoDeNotaDeCredito_GuardaLaFormaDeCobroDeLaNota()
        Assert.True(Cobrar())
        Assert.Equal(1, Filas("CAJANOTACREDITO", Ingreso(), " AND CODCOMPROBANTE = " & nota))
        Assert.Equal(DBNull.Value, Ejecutar("SELECT NUMAPERTURA FROM CAJAINGRESOS WHERE CODINGRESO = @p0", Ingreso()))
    End Sub

    <Fact>
    Public Sub DsRecorrer_DevuelvenElCobroGuardado()
        Assert.True(Cobrar())
        Dim cod As Long = Ingreso()
        ' The receipt is listed for its till, company and 1; CDec is used because the column comes
        ' back numeric.
        Assert.Equal(CDec(cod), CDec(cobro.DsRecorrerCodigo(caja, emp.Codigo, 1).Tables(0).Rows(0)("CODINGRESO")))
        Dim cabecera As DataRow = cobro.DsRecorrerDescripcion(cod, emp.Codigo).Tables(0).Rows(0)
        Assert.Equal("GUARANIES", cabecera("DESMONEDA"))
        Assert.Equal("10/11/2026", cabecera("FECHAINGRESO"))
        Dim facturas As DataTable = Tabla(cobro.DsRecorrerFacturasCobradas(cod))
        Assert.Equal(2, facturas.Rows.Count)
        ' CLIENTE joins surname and name as "PEREZ, JUAN", and NUMCOMPROBANTE is the voucher
        ' type's number, not the invoice number.
        Assert.Equal("PEREZ, JUAN", facturas.Rows(0)("CLIENTE"))
        Assert.Equal("FCO", facturas.Rows(0)("NUMCOMPROBANTE"))
        Dim formas As DataTable = Tabla(cobro.DsRecorrerFormasCobro(cod))
        Assert.Equal(4, formas.Rows.Count)
        ' Row 1 is the cheque, so this relies on the payment forms coming back in line order.
        Assert.Equal(250000.5D, CDec(formas.Rows(1)("IMPORTEFORMACOBRO")))
        Dim cheques As DataTable = Tabla(cobro.DsRecorrerCheque(cod))
        Assert.Equal("BANCO CONTINENTAL", cheques.Rows(0)("DESBANCO"))
        Assert.Equal("20/11/2026", cheques.Rows(0)("VENCIMIENTO"))
        Assert.Equal("JUAN PEREZ", cheques.Rows(0)("LIBRADOR"))
        Assert.Equal("VISA", Tabla(cobro.DsRecorrerTarjeta(cod)).Rows(0)("DESTARJETA"))
        Assert.Equal("NC-9", Tabla(cobro.DsRecorrerNotaCredito(cod)).Rows(0)("NUMNOTACREDITO"))
    End Sub

    <Fact>
    Public Sub Eliminar_BorraElCobroYTodosSusDetalles()
        Assert.True(Cobrar())
        Dim cod As Long = Ingreso()
        Assert.True(cobro.Eliminar(cod))
        ' Every table the receipt wrote to must be empty for its code.
        For Each tabla As String In {"CAJAINGRESOS", "CAJAFACTURASCOBRADAS", "CAJAFORMACOBRO", "CAJACHEQUESRECIBIDOS", "CAJATARJETAS", "CAJANOTACREDITO"}
            Assert.Equal(0, Filas(tabla, cod))
        Next
    End Sub

    <Fact>
    Public Sub Insertar_ConChequeDeUnaLineaSinFormaDeCobro_AvisaYNoGuardaNada()
        Dim antes As Integer = Mensajes
        Assert.False(Cobrar(lineaCheque:=9))
        Assert.True(Mensajes > antes)
        ' No header, no invoice link and no audit row remain, so nothing is kept from a save that
        ' failed partway through.
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM CAJAINGRESOS WHERE NUMCAJA = @p0 AND CODEMPRESA = @p1", caja, emp.Codigo)))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM CAJAFACTURASCOBRADAS WHERE CODVENTA = @p0", ventas(0))))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM AUDITORIAMOVIMIENTO WHERE CODEMPRESA = @p0", emp.Codigo)))
    End Sub

    <Fact>
    Public Sub Insertar_DosCajasALaVez_CadaCobroConSuCodigo()
        ' Another transaction inserts this code and commits only a second later; Insertar has to
        ' wait for it and then take the code after it.
        Dim otro As Long = Nuevo("CAJAINGRESOS", "CODINGRESO")
        MientrasOtraCajaGuarda(Sub() Assert.True(Cobrar()), "INSERT INTO CAJAINGRESOS (CODINGRESO, CODEMPRESA) VALUES (@p0, @p1)", otro, emp.Codigo)
        Assert.Equal(otro + 1, Ingreso())
        Assert.Equal(2, Filas("CAJAFACTURASCOBRADAS", otro + 1))
    End Sub

    <Fact>
    Public Sub LasLecturas_NoDejanConexionesAbiertas()
        Assert.True(Cobrar())
        Dim cod As Long = Ingreso()
        ' A read that leaves its connection open adds about five connections over the five runs,
        ' while one that closes it adds at most the two the pool keeps.
        Assert.InRange(ConexionesDejadas(Sub() Tabla(cobro.DsRecorrerFacturasCobradas(cod))), 0, 2)
        Assert.InRange(ConexionesDejadas(Sub() Tabla(cobro.DsRecorrerFormasCobro(cod))), 0, 2)
        Assert.InRange(ConexionesDejadas(Sub() Tabla(cobro.DsRecorrerCheque(cod))), 0, 2)
        Assert.InRange(ConexionesDejadas(Sub() Tabla(cobro.DsRecorrerTarjeta(cod))), 0, 2)
        Assert.InRange(ConexionesDejadas(Sub() Tabla(cobro.DsRecorrerNotaCredito(cod))), 0, 2)
        Assert.InRange(ConexionesDejadas(Sub() LeerCotizacion(cobro.RecorrerCotizacion(CInt(emp.Codigo)))), 0, 2)
    End Sub

    <Fact>
    Public Sub RecorrerCotizacion_DaLaUltimaDeCadaMoneda()
        Cotizaciones(emp)
        ' Only the latest quote of each currency is listed, so the company's single currency gives
        ' one line.
        Assert.Equal({"GUARANIES 7200 7300 09/11/2026"}, LeerCotizacion(cobro.RecorrerCotizacion(CInt(emp.Codigo))))
    End Sub
End Class
