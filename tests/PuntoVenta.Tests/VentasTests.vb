''' <summary>
''' Tests for sales through SentVentas.Ventas. The constructor writes one set of master rows, and
''' every test then records sales with VentaContado (counter sale, Insertar) or Mayorista (wholesale
''' sale, Insertar_Mayorista). The DETPC row set up in the constructor is the shared counter: each
''' sale takes the last number plus one, so tests that record several sales see 42, 43 and onward.
''' Results are checked through the class's own Ds* readers and through direct queries on the cash,
''' instalment, stock and audit tables.
''' </summary>
Public Class VentasTests
    Private ReadOnly emp As New Empresa
    Private ReadOnly venta As New SentVentas.Ventas
    ''' <summary>
    ''' Codes of the master rows written in the constructor, shared by all helpers of one test.
    ''' </summary>
    Private ReadOnly cliente, comprobante, vendedor, iva, descuento As Long
    Private ReadOnly prodA, prodB As Long
    Private Const Ip As String = "PC1"
    ''' <summary>
    ''' The sale date, 10 November 2026. It is also the case where reading day and month in the
    ''' wrong order gives 11 October.
    ''' </summary>
    Private ReadOnly fecha As New Date(2026, 11, 10)

    ' Master rows of a sale: client, document type with its stamp at terminal PC1 (last number 41),
    ' seller, VAT rate, discount and two products (A has stock 10 in the branch, B none).
    Sub New()
        cliente = NuevoCliente("PEREZ")
        ' The sale's document type has NCREDITO 0. Its DETPC row for terminal PC1 holds the stamp
        ' '12345678' and the last number 41.
        comprobante = Nuevo("TIPOCOMPROBANTE", "CODCOMPROBANTE")
        Ejecutar("INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, CODEMPRESA, NUMTIPOCOMPRO, DESCOMPROBANTE, NCREDITO) VALUES (@p0, @p1, 'FAC', 'FACTURA', 0)", comprobante, emp.Codigo)
        Ejecutar("INSERT INTO DETPC (CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, IP, NROTIMBRADO, ULTIMO) VALUES (@p0, @p1, @p2, @p3, '12345678', 41)", emp.Codigo, emp.Sucursal, comprobante, Ip)
        vendedor = Nuevo("VENDEDOR", "CODVENDEDOR")
        Ejecutar("INSERT INTO VENDEDOR (CODVENDEDOR, NUMVENDEDOR, DESVENDEDOR) VALUES (@p0, 'V1', 'GOMEZ')", vendedor)
        iva = Nuevo("IVA", "CODIVA")
        ' The VAT rate is 10 with coefficient 11. Taxed amounts in these tests carry a VAT of one
        ' eleventh, for example 37.500 / 11 ≈ 3.409.
        Ejecutar("INSERT INTO IVA (CODIVA, PORCENTAJEIVA, COHEFICIENTE) VALUES (@p0, 10, 11)", iva)
        descuento = Nuevo("DESCUENTOPRODUCTO", "CODDESCUENTO")
        Ejecutar("INSERT INTO DESCUENTOPRODUCTO (CODDESCUENTO, PORCENTAJEDESCUENTO) VALUES (@p0, 5)", descuento)
        prodA = NuevoProducto("A", 8000D)
        prodB = NuevoProducto("B", 3000D)
        ' Only A has a branch stock row. B starts with no row, which ProductoSucursal reads as 0.
        Ejecutar("INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, CANTIDAD) VALUES (@p0, @p1, 10)", prodA, emp.Sucursal)
    End Sub

    Private Function NuevoCliente(ByVal apellido As String) As Long
        Dim cod As Long = Nuevo("CLIENTES", "CODCLIENTE")
        ' The client number is "C" followed by its code, so each client's number is unique.
        Ejecutar("INSERT INTO CLIENTES (CODCLIENTE, CODEMPRESA, NUMCLIENTE, APELLIDO, NOMBRE, CLIENTEEXENTO) VALUES (@p0, @p1, @p2, @p3, 'JUAN', 0)", _
            cod, emp.Codigo, "C" & cod, apellido)
        Return cod
    End Function

    Private Function NuevoProducto(ByVal nombre As String, ByVal costo As Decimal) As Long
        Dim cod As Long = Nuevo("PRODUCTOS", "CODPRODUCTO")
        ' The barcode is stored as "779", the code and a trailing space, while the sale lines send
        ' it without the space. The first sale test expects those lines to match. COSTOPP is the
        ' given cost and ULTIMOCOSTO is cost plus 100 (8.000 and 8.100 for A).
        Ejecutar("INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODIGOBARRA, DESPRODUCTO, CODIVA, CODMONEDA, CODDESCUENTO, COSTOANTERIOR, COSTOPP, ULTIMOCOSTO) " & _
            "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p7, @p8)", cod, emp.Codigo, "779" & cod & " ", "PRODUCTO " & nombre, iva, emp.Moneda, descuento, costo, costo + 100D)
        Return cod
    End Function

    ' A counter sale as the POS screen records it: 2 x A at 12.500 and 1,5 x B at 4.000, cash 31.000.
    ' Header totals and exchange rates go into the SQL text as given, so they come without separators.
    Private Function VentaContado(Optional ByVal exenta As String = "31000", Optional ByVal gravada As String = "0", _
            Optional ByVal totalIva As String = "0", Optional ByVal totalDescuento As String = "0") As Long
        Dim detalles As DataTable = Tabla("CODIGO,Cantidad_AFacturar,Precio,Cantidad")
        ' Quantities use a comma for decimals and prices use a dot for thousands, as on the
        ' screen: 2 x 12.500 = 25.000 and 1,5 x 4.000 = 6.000, which makes 31.000.
        detalles.Rows.Add("779" & prodA, "2", "12.500", "2")
        detalles.Rows.Add("779" & prodB, "1,5", "4.000", "1,5")
        ' Terminal Ip selects the DETPC row, and "001" and "002" become the prefix of the sale
        ' number. The argument 7 is the register, which the test reads back as NUMCAJA 7.
        Return venta.Insertar(emp.Moneda, emp.Usuario, emp.Codigo, CInt(emp.Sucursal), "001", cliente, CInt(comprobante), "", "", fecha, _
            "1", "1", exenta, gravada, totalIva, totalDescuento, "0", CInt(vendedor), 0, "1", detalles, New DataTable, "0", "", Ip, 7, "0", _
            New DataTable, New DataTable, New DataTable, New DataTable, New DataTable, 3, "0", "0", 9, "001", "002", "", "1", "0", "0", "0")
    End Function

    <Fact>
    Public Sub Insertar_GuardaVentaLineasStockCobroYAuditoria()
        Dim cod As Long = VentaContado()
        Assert.NotEqual(0L, cod)
        Dim v As DataRow = Fila("SELECT * FROM VENTAS WHERE CODVENTA = @p0", cod)
        ' The sale number is "001" + "002" + 42 padded to seven digits, where 42 is DETPC's last
        ' number 41 plus one. NUMVENTATIMBRADO holds only the 42.
        Assert.Equal("0010020000042", v("NUMVENTA"))
        Assert.Equal("42", v("NUMVENTATIMBRADO"))
        Assert.Equal("12345678", v("NROTIMBRADO"))
        Assert.Equal(fecha, CDate(v("FECHAVENTA")))
        Assert.Equal(31000D, CDec(v("TOTALEXENTA")))
        ' The argument 3 passed to Insertar reads back as TIPOVENTA.
        Assert.Equal(3, CInt(v("TIPOVENTA")))
        Assert.Equal(CDec(cliente), CDec(v("CODCLIENTE")))
        Assert.True(IsDBNull(v("CODCLIENTEFACTURA")))
        Assert.Equal(42D, CDec(Ejecutar("SELECT ULTIMO FROM DETPC WHERE CODEMPRESA = @p0", emp.Codigo)))
        Dim lineas As DataTable = venta.DsRecorrerDetalle(cod)
        Assert.Equal(2, lineas.Rows.Count)
        Assert.Equal(CDec(prodA), CDec(lineas.Rows(0)("CODPRODUCTO")))
        Assert.Equal(2D, CDec(lineas.Rows(0)("CANTIDAD")))
        ' The line amount is quantity times price: 2 x 12.500 = 25.000.
        Assert.Equal(25000D, CDec(lineas.Rows(0)("IMPORTELINEA")))
        ' Costs come from the product row (COSTOPP 8.000, ULTIMOCOSTO 8.100), not from the lines.
        Assert.Equal(8000D, CDec(lineas.Rows(0)("COSTOPROMEDIO")))
        Assert.Equal(8100D, CDec(lineas.Rows(0)("COSTOULTIMO")))
        Assert.Equal(1.5D, CDec(lineas.Rows(1)("CANTIDAD")))
        Assert.Equal(6000D, CDec(lineas.Rows(1)("IMPORTELINEA")))
        Assert.Equal("PRODUCTO B", lineas.Rows(1)("DESPRODUCTO"))

        ' Stock of A goes from 10 to 8. B had no row and goes to -1,5, so a sale is not refused
        ' for lack of stock.
        Assert.Equal(8D, venta.ProductoSucursal(prodA, emp.Sucursal))
        Assert.Equal(-1.5D, venta.ProductoSucursal(prodB, emp.Sucursal))

        ' A counter sale is paid at once: one cash income row is linked to the sale through
        ' CAJAFACTURASCOBRADAS.
        Dim ingreso As Long = CLng(Ejecutar("SELECT CODINGRESO FROM CAJAFACTURASCOBRADAS WHERE CODVENTA = @p0", cod))
        Dim ci As DataRow = Fila("SELECT * FROM CAJAINGRESOS WHERE CODINGRESO = @p0", ingreso)
        Assert.Equal(7D, CDec(ci("NUMCAJA")))
        Assert.Equal(fecha, CDate(ci("FECINGRESO")))
        Dim fc As DataRow = Fila("SELECT * FROM CAJAFORMACOBRO WHERE CODINGRESO = @p0", ingreso)
        Assert.Equal(31000D, CDec(fc("IMPORTE")))
        ' The whole amount goes to payment form 1.
        Assert.Equal(1D, CDec(fc("CODFORCOBRO")))
        Dim au As DataRow = Fila("SELECT * FROM AUDITORIAMOVIMIENTO WHERE CODEMPRESA = @p0 AND INSERTAR = 1", emp.Codigo)
        Assert.Equal("0010020000042", au("NUMERO"))
        ' The audit note is "CLIENTE : " followed by surname and name, and CANTIDAD holds the
        ' number of lines.
        Assert.Equal("CLIENTE : PEREZ JUAN", au("OBSERVACION"))
        Assert.Equal("2", au("CANTIDAD"))
    End Sub

    ' The same sale with A taxed (22.727 plus 2.273 of VAT), B exempt (6.000) and 1.000 off: the cash taken is its total.
    <Fact>
    Public Sub Insertar_ConProductosGravados_CobraElTotalDeLaVenta()
        ' The header is split as 6.000 exempt + 22.727 taxed + 2.273 VAT - 1.000 discount =
        ' 30.000, so the cash taken must be 30.000, not the 31.000 of the lines.
        Dim cod As Long = VentaContado("6000", "22727", "2273", "1000")
        Dim ingreso As Long = CLng(Ejecutar("SELECT CODINGRESO FROM CAJAFACTURASCOBRADAS WHERE CODVENTA = @p0", cod))
        Assert.Equal(30000D, CDec(Ejecutar("SELECT IMPORTE FROM CAJAFORMACOBRO WHERE CODINGRESO = @p0", ingreso)))
    End Sub

    ' A till whose regional settings put the month first records its sales on their own date.
    <Fact>
    Public Sub Insertar_ConFechasMesPrimero_GuardaLaFechaDeLaVenta()
        ' The culture is cloned so that only the short date pattern changes. EnCultura runs the
        ' two sales under it.
        Dim mesPrimero As Globalization.CultureInfo = CType(Threading.Thread.CurrentThread.CurrentCulture.Clone(), Globalization.CultureInfo)
        mesPrimero.DateTimeFormat.ShortDatePattern = "M/d/yyyy"
        Dim cod, codMayorista As Long
        EnCultura(mesPrimero, Sub()
                                  cod = VentaContado()
                                  ' A wholesale sale runs under the same culture, so its date and
                                  ' time must survive as well.
                                  codMayorista = Mayorista("1", New DataTable, New DataTable, New DataTable, New DataTable, New DataTable, New DataTable, "")
                              End Sub)
        Assert.Equal(fecha, CDate(Ejecutar("SELECT FECHAVENTA FROM VENTAS WHERE CODVENTA = @p0", cod)))
        Assert.Equal(fecha, CDate(Ejecutar("SELECT I.FECINGRESO FROM CAJAINGRESOS I INNER JOIN CAJAFACTURASCOBRADAS F ON F.CODINGRESO = I.CODINGRESO WHERE F.CODVENTA = @p0", cod)))
        ' B had no branch row, and the sale must create one whose last-inventory date is the sale
        ' date.
        Assert.Equal(fecha, CDate(Ejecutar("SELECT ULTIMOINVENTARIO FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = @p0", prodB)))
        ' The wholesale sale keeps its 15:30 time of day, where the counter sale keeps only the
        ' date.
        Assert.Equal(fecha.AddHours(15.5), CDate(Ejecutar("SELECT FECHAVENTA FROM VENTAS WHERE CODVENTA = @p0", codMayorista)))
    End Sub

    <Fact>
    Public Sub Insertar_NumerosSeguidos_SaltandoElQueYaEstaUsado()
        Dim usado As Long = Nuevo("VENTAS", "CODVENTA")
        ' Number 43 is already used by a sale with the same stamp, so the second sale must skip
        ' it.
        Ejecutar("INSERT INTO VENTAS (CODVENTA, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMVENTA, NROTIMBRADO, ESTADO) VALUES (@p0, @p1, @p2, @p3, '0010020000043', '12345678', 0)", _
            usado, emp.Codigo, emp.Sucursal, comprobante)
        Dim a As Long = VentaContado()
        Dim b As Long = VentaContado()
        ' The sale codes are consecutive even though the second number jumps from 42 to 44.
        Assert.Equal(a + 1, b)
        Assert.Equal("0010020000042", Ejecutar("SELECT NUMVENTA FROM VENTAS WHERE CODVENTA = @p0", a))
        Assert.Equal("0010020000044", Ejecutar("SELECT NUMVENTA FROM VENTAS WHERE CODVENTA = @p0", b))
        ' DETPC ends at 44, the number actually used, and not at 43.
        Assert.Equal(44D, CDec(Ejecutar("SELECT ULTIMO FROM DETPC WHERE CODEMPRESA = @p0", emp.Codigo)))
        ' Two sales of 2 x A take stock from 10 to 6.
        Assert.Equal(6D, venta.ProductoSucursal(prodA, emp.Sucursal))
    End Sub

    <Fact>
    Public Sub Insertar_SinTimbrado_AvisaYNoGuardaNada()
        ' An empty stamp must stop the sale before anything is written.
        Ejecutar("UPDATE DETPC SET NROTIMBRADO = '' WHERE CODEMPRESA = @p0", emp.Codigo)
        ' Mensajes counts the messages shown, and a rise proves the user was warned.
        Dim antes As Integer = Mensajes
        Assert.Equal(0L, VentaContado())
        Assert.True(Mensajes > antes)
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM VENTAS WHERE CODEMPRESA = @p0", emp.Codigo)))
        ' The last number stays at 41, and stock of A is untouched.
        Assert.Equal(41D, CDec(Ejecutar("SELECT ULTIMO FROM DETPC WHERE CODEMPRESA = @p0", emp.Codigo)))
        Assert.Equal(10D, venta.ProductoSucursal(prodA, emp.Sucursal))
    End Sub
    <Fact>
    Public Sub Insertar_ConCodigoDeBarrasDesconocido_DeshaceLaVenta()
        ' B's barcode no longer matches its line. The sale fails after A's line, and the test
        ' expects the sale, the number and the cash income all to be rolled back.
        Ejecutar("UPDATE PRODUCTOS SET CODIGOBARRA = 'OTRO' WHERE CODPRODUCTO = @p0", prodB)
        Dim antes As Integer = Mensajes
        Assert.Equal(0L, VentaContado())
        Assert.True(Mensajes > antes)
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM VENTAS WHERE CODEMPRESA = @p0", emp.Codigo)))
        Assert.Equal(41D, CDec(Ejecutar("SELECT ULTIMO FROM DETPC WHERE CODEMPRESA = @p0", emp.Codigo)))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM CAJAINGRESOS WHERE CODEMPRESA = @p0", emp.Codigo)))
    End Sub

    ' Wholesale lines as the sales screen fills them: 3 x A at 12.500 (taxed), 2 x B at 4.000 (exempt).
    Private Function LineasMayorista() As DataTable
        Dim d As DataTable = Tabla("Cantidad,PrecioVentaBruto,PrecioVentaNeto,PrecioVentaLista,CostoPromedio,UltimoCosto,PorIva,PorDesc,PorcenComi,Exenta,Gravada,CodProducto,CodMonedaProducto")
        ' Values are formatted as the screen shows them. A is taxed (gravada 3 x 12.500 = 37.500,
        ' VAT 10, commission 2,5) and B is exempt (2 x 4.000 = 8.000).
        d.Rows.Add("3", "12.500", "12.500", "13.000", "8.000", "8.100", "10", "0", "2,5", "0", "37.500", prodA, emp.Moneda)
        d.Rows.Add("2", "4.000", "4.000", "4.000", "3.000", "3.100", "0", "0", "0", "8.000", "0", prodB, emp.Moneda)
        Return d
    End Function

    ' Sold at 15:30, as a date picker passes it with the time of day.
    Private Function Mayorista(ByVal modalidad As String, ByVal cuotas As DataTable, ByVal formas As DataTable, ByVal cheques As DataTable, _
            ByVal tarjetas As DataTable, ByVal notas As DataTable, ByVal presupuestos As DataTable, ByVal timbrado As String) As Long
        ' The header passes 8.000 exempt, 37.500 taxed and 3.409 VAT, a total of 45.500. "F-77" is
        ' the card invoice prefix, "RUTA 2" is passed as text, and 4, 5 and 6 follow the stamp.
        ' The test reads back 4 as CODVEHICULO and "15.000" as IMPORTEFLETE 15.000.
        Return venta.Insertar_Mayorista(emp.Moneda, emp.Usuario, emp.Codigo, CInt(emp.Sucursal), "001", cliente, CInt(comprobante), "F-77", "", fecha.AddHours(15.5), _
            "1", "1", "8000", "37500", "3409", "0", "0", CInt(vendedor), 0, "1", LineasMayorista(), cuotas, modalidad, "RUTA 2", Ip, 7, "0", _
            formas, cheques, tarjetas, notas, presupuestos, 3, "0", "0", 9, "001", "002", timbrado, 4, 5, 6, "15.000")
    End Function

    <Fact>
    Public Sub InsertarMayorista_Credito_GuardaCuotasYPresupuesto()
        Dim tipoPre As Long = Nuevo("TIPOCOMPROBANTE", "CODCOMPROBANTE")
        Ejecutar("INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, CODEMPRESA, NUMTIPOCOMPRO, DESCOMPROBANTE) VALUES (@p0, @p1, 'PRE', 'PRESUPUESTO')", tipoPre, emp.Codigo)
        Dim pre As Long = Nuevo("PRESUPUESTOVENTAS", "CODPRESUPUESTO")
        Ejecutar("INSERT INTO PRESUPUESTOVENTAS (CODPRESUPUESTO, CODCOMPROBANTE, NUMPRESUPUESTO, CODCLIENTE, CODMONEDA, COTIZACION1) VALUES (@p0, @p1, 'P-9', @p2, @p3, 1)", pre, tipoPre, cliente, emp.Moneda)
        Ejecutar("INSERT INTO PRESUPUESTOVENTASDETALLE (CODPRESUPUESTO, LINEANUMERO, CODPRODUCTO, CANTIDAD, PRECIOVENTANETO, IMPORTELINEA) VALUES (@p0, 1, @p1, 2, 4000, 8000)", pre, prodB)
        Ejecutar("INSERT INTO PRESUPUESTOVENTASDETALLE (CODPRESUPUESTO, LINEANUMERO, CODPRODUCTO, CANTIDAD, PRECIOVENTANETO, IMPORTELINEA) VALUES (@p0, 0, @p1, 3, 12500, 37500)", pre, prodA)
        Dim cuotas As DataTable = Tabla("CUOTA,Importe,VENCIMIENTO")
        ' Two instalments of 22.750 make the 45.500 total. Due dates are day-first and a month
        ' apart.
        cuotas.Rows.Add("1", "22.750", "10/12/2026")
        cuotas.Rows.Add("2", "22.750", "10/1/2027")
        Dim presupuestos As DataTable = Tabla("CODPRESUPUESTOVENTA")
        presupuestos.Rows.Add(pre)

        ' Modality "1" is credit, so no cash income is recorded for this sale.
        Dim cod As Long = Mayorista("1", cuotas, New DataTable, New DataTable, New DataTable, New DataTable, presupuestos, "")
        Assert.NotEqual(0L, cod)
        Dim v As DataRow = Fila("SELECT * FROM VENTAS WHERE CODVENTA = @p0", cod)
        Assert.Equal("0010020000042", v("NUMVENTA"))
        Assert.Equal("12345678", v("NROTIMBRADO"))
        Assert.Equal(New Date(2026, 11, 10, 15, 30, 0), CDate(v("FECHAVENTA")))
        Assert.Equal(15000D, CDec(v("IMPORTEFLETE")))
        Assert.Equal(4D, CDec(v("CODVEHICULO")))
        Assert.Equal(37500D, CDec(v("TOTALGRAVADA")))
        Assert.Equal(1, CInt(v("MODALIDADPAGO")))
        ' A credit sale must leave no row in CAJAFACTURASCOBRADAS.
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM CAJAFACTURASCOBRADAS WHERE CODVENTA = @p0", cod)))

        Dim lineas As DataTable = venta.DsRecorrerDetalle(cod)
        Assert.Equal(2, lineas.Rows.Count)
        Assert.Equal(37500D, CDec(lineas.Rows(0)("IMPORTELINEA")))
        Assert.Equal(13000D, CDec(lineas.Rows(0)("PRECIOVENTALISTA")))
        Assert.Equal(2.5D, CDec(lineas.Rows(0)("PORCENCOMI")))
        Assert.Equal(8000D, CDec(lineas.Rows(1)("IMPORTELINEA")))
        ' Stock falls by the wholesale quantities: A goes from 10 to 7, and B goes from 0 to -2.
        Assert.Equal(7D, venta.ProductoSucursal(prodA, emp.Sucursal))
        Assert.Equal(-2D, venta.ProductoSucursal(prodB, emp.Sucursal))

        Dim c As DataTable = venta.DsRecorrerCuotas(cod)
        Assert.Equal(2, c.Rows.Count)
        Assert.Equal(22750D, CDec(c.Select("CUOTA = 2")(0)("IMPORTE")))
        ' The due date "10/1/2027" is read day-first as 10 January 2027.
        Assert.Equal(New Date(2027, 1, 10), CDate(c.Select("CUOTA = 2")(0)("VENCIMIENTO")))
        ' Each instalment opens a receivable whose balance is its full amount.
        Assert.Equal(22750D, CDec(Ejecutar("SELECT SALDOCUOTA FROM FACTURACOBRAR WHERE CODVENTA = @p0 AND CODNUMEROCUOTA = 1", cod)))

        Dim p As DataTable = venta.DsRecorrerPresupuestoVenta(cod)
        Assert.Equal(1, p.Rows.Count)
        Assert.Equal("PRE", p.Rows(0)("COMPROBANTE"))
        Assert.Equal("P-9", p.Rows(0)("NUMPRESUPUESTO"))
        Dim pl As DataTable = venta.DsRecorrerDetalle(pre, 1)
        Assert.Equal(2, pl.Rows.Count)
        Assert.Equal(CDec(prodA), CDec(pl.Rows(0)("CODPRODUCTO")))
        Assert.Equal(8000D, CDec(pl.Rows(1)("IMPORTELINEA")))

        Dim au As DataRow = Fila("SELECT * FROM AUDITORIAMOVIMIENTO WHERE CODEMPRESA = @p0 AND INSERTAR = 1", emp.Codigo)
        ' The audit row's IMPORTE is expected as "22750", the amount of each instalment.
        Assert.Equal("22750", au("IMPORTE"))
    End Sub

    ' Payment lines of a cash wholesale sale (45.500): cash, cheque, card in 3 instalments, credit note.
    Private Function CobroCompleto(ByRef formas As DataTable, ByRef cheques As DataTable, ByRef tarjetas As DataTable, ByRef notas As DataTable) As Long
        ' The four payment forms take codes efectivo to efectivo+3 in the order cash, cheque, card
        ' and credit note. The loop writes them with consecutive codes, relying on those codes
        ' being free.
        Dim efectivo As Long = Nuevo("TIPOFORMACOBRO", "CODFORCOBRO")
        For k As Integer = 0 To 3
            Ejecutar("INSERT INTO TIPOFORMACOBRO (CODFORCOBRO, CODEMPRESA, NUMFORCOBRO, DESFORCOBRO) VALUES (@p0, @p1, @p2, @p2)", efectivo + k, emp.Codigo, {"EFE", "CHE", "TAR", "NC"}(k))
        Next
        Dim banco As Long = Nuevo("BANCO", "CODBANCO")
        Ejecutar("INSERT INTO BANCO (CODBANCO, NUMBANCO, DESBANCO) VALUES (@p0, 'B1', 'BANCO UNO')", banco)
        ' The card company is a client of the company, and the card invoice is issued to it.
        Dim emisora As Long = NuevoCliente("PROCARD")
        Dim tarjeta As Long = Nuevo("TIPOTARJETA", "CODTARJETA")
        Ejecutar("INSERT INTO TIPOTARJETA (CODTARJETA, CODEMPRESA, NUMTIPOTARJE, DESTARJETA, CODCLIENTE) VALUES (@p0, @p1, 'V', 'VISA', @p2)", tarjeta, emp.Codigo, emisora)
        ' The 'TAR' type is used for the card company's invoice, and 'NC' (NCREDITO 1) for the
        ' credit note type.
        For Each t As String() In {New String() {"TAR", "0"}, New String() {"NC", "1"}}
            Ejecutar("INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, CODEMPRESA, NUMTIPOCOMPRO, DESCOMPROBANTE, NCREDITO) VALUES (@p0, @p1, @p2, @p2, @p3)", _
                Nuevo("TIPOCOMPROBANTE", "CODCOMPROBANTE"), emp.Codigo, t(0), CInt(t(1)))
        Next
        formas = Tabla("LINEA,CODFORCOBRO,CODMONEDA,cotizacion1,cotizacion2,importeformacobro")
        formas.Columns("LINEA").DataType = GetType(Integer)
        ' LINEA is an Integer primary key, so the cheque, card and note rows can be matched to
        ' their payment line by number.
        formas.PrimaryKey = {formas.Columns("LINEA")}
        ' 5.500 + 10.000 + 22.000 + 8.000 = 45.500, the sale total.
        formas.Rows.Add(1, efectivo, emp.Moneda, "1", "1", "5.500")
        formas.Rows.Add(2, efectivo + 1, emp.Moneda, "1", "1", "10.000")
        formas.Rows.Add(3, efectivo + 2, emp.Moneda, "1", "1", "22.000")
        formas.Rows.Add(4, efectivo + 3, emp.Moneda, "1", "1", "8.000")
        cheques = Tabla("linea,CODBANCO,CODESTADO,VENCIMIENTO,NUMERO,LIBRADOR")
        cheques.Rows.Add(2, banco, 1, "20/12/2026", "000123", "ACME S.A.")
        tarjetas = Tabla("linea,CODTARJETA,NUMERO,cuotas,vencimiento")
        tarjetas.Rows.Add(3, tarjeta, "4111", "3", "1/12/2026")
        notas = Tabla("linea,NUMERO")
        notas.Rows.Add(4, "555")
        Return emisora
    End Function

    <Fact>
    Public Sub InsertarMayorista_Contado_GuardaFormasChequeTarjetaYNotaCredito()
        Dim formas, cheques, tarjetas, notas As DataTable
        Dim emisora As Long = CobroCompleto(formas, cheques, tarjetas, notas)
        ' A ticket range for this document type: the stamp comes from the screen, not from DETPC.
        Ejecutar("INSERT INTO VENTASCONFIG (CODCONFIG, CODEMPRESA, RANGOTICKET) VALUES (@p0, @p0, @p1)", emp.Codigo, comprobante)

        ' Modality "0" is cash. The stamp "87654321" is given because the VENTASCONFIG ticket
        ' range makes the sale take it from this argument.
        Dim cod As Long = Mayorista("0", New DataTable, formas, cheques, tarjetas, notas, New DataTable, "87654321")
        Assert.NotEqual(0L, cod)
        Assert.Equal("87654321", Ejecutar("SELECT NROTIMBRADO FROM VENTAS WHERE CODVENTA = @p0", cod))
        Dim ingreso As Long = CLng(Ejecutar("SELECT CODINGRESO FROM CAJAFACTURASCOBRADAS WHERE CODVENTA = @p0", cod))

        Dim f As DataTable = venta.DsRecorrerFormasCobro(ingreso)
        Assert.Equal(4, f.Rows.Count)
        ' Forms are read in line order, so row 1 is the cheque.
        Assert.Equal("CHE", f.Rows(1)("NUMFORCOBRO"))
        Assert.Equal(10000D, CDec(f.Rows(1)("IMPORTEFORMACOBRO")))
        Dim ch As DataTable = venta.DsRecorrerCheque(ingreso)
        Assert.Equal(1, ch.Rows.Count)
        Assert.Equal("BANCO UNO", ch.Rows(0)("DESBANCO"))
        Assert.Equal("000123", ch.Rows(0)("NUMCHEQUE"))
        Assert.Equal("ACME S.A.", ch.Rows(0)("LIBRADOR"))
        ' The cheque's due date reads back as day-first text.
        Assert.Equal("20/12/2026", ch.Rows(0)("VENCIMIENTO"))
        Assert.Equal(10000D, CDec(Ejecutar("SELECT IMPORTE FROM CAJACHEQUESRECIBIDOS WHERE CODINGRESO = @p0", ingreso)))
        Dim t As DataTable = venta.DsRecorrerTarjeta(ingreso)
        Assert.Equal(1, t.Rows.Count)
        Assert.Equal("VISA", t.Rows(0)("DESTARJETA"))
        Assert.Equal("4111", t.Rows(0)("NUMTARJETA"))
        Dim nc As DataTable = venta.DsRecorrerNotaCredito(ingreso)
        Assert.Equal(1, nc.Rows.Count)
        Assert.Equal("555", nc.Rows(0)("NUMNOTACREDITO"))
        Assert.Equal("NC", Ejecutar("SELECT TC.NUMTIPOCOMPRO FROM CAJANOTACREDITO N INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = N.CODCOMPROBANTE WHERE N.CODINGRESO = @p0", ingreso))

        ' The card company's invoice for the card payment, in 3 monthly instalments.
        Dim pertenece As DataTable = venta.DsVentasPertenece(cod)
        Assert.Equal(1, pertenece.Rows.Count)
        Dim codTarjeta As Long = CLng(pertenece.Rows(0)("CODVENTA"))
        ' The card invoice is found through DsVentasPertenece, which lists the sales that belong
        ' to this one.
        Dim vt As DataRow = Fila("SELECT V.*, TC.NUMTIPOCOMPRO FROM VENTAS V INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = V.CODCOMPROBANTE WHERE V.CODVENTA = @p0", codTarjeta)
        Assert.Equal(CDec(emisora), CDec(vt("CODCLIENTE")))
        Assert.Equal("TAR", vt("NUMTIPOCOMPRO"))
        Assert.Equal(5, CInt(vt("ESTADO")))
        ' The card invoice number starts with the "F-77" passed to Insertar_Mayorista, and its
        ' state is 5.
        Assert.Equal("F-771", vt("NUMVENTA"))
        ' The 22.000 card amount is split into 20.000 taxed and 2.000 of VAT, which is 22.000 /
        ' 11.
        Assert.Equal(20000D, CDec(vt("TOTALGRAVADA")))
        Assert.Equal(2000D, CDec(vt("TOTALIVA")))
        Dim c As DataTable = venta.DsRecorrerCuotas(codTarjeta)
        Assert.Equal(3, c.Rows.Count)
        Dim cuota1 As DataRow = c.Select("CUOTA = 1")(0), cuota3 As DataRow = c.Select("CUOTA = 3")(0)
        ' 22.000 / 3 = 7.333,33. The first instalment takes the remainder (7.334) and the others
        ' take 7.333, so the three still add up to 22.000.
        Assert.Equal(7334D, CDec(cuota1("IMPORTE")))
        Assert.Equal(7333D, CDec(cuota3("IMPORTE")))
        Assert.Equal(New Date(2026, 12, 1), CDate(cuota1("VENCIMIENTO")))
        ' Due dates are monthly from the card's first due date: 1/12/2026, 1/1/2027 and 1/2/2027.
        Assert.Equal(New Date(2027, 2, 1), CDate(cuota3("VENCIMIENTO")))

        Dim d As DataTable = venta.DsRecorrerDescripcion(cod)
        Assert.Equal(1, d.Rows.Count)
        ' IMPORTECOBRO is the 45.500 paid. FECHAVENTA reads back as day-first text without the
        ' time of day.
        Assert.Equal(45500D, CDec(d.Rows(0)("IMPORTECOBRO")))
        Assert.Equal("10/11/2026", d.Rows(0)("FECHAVENTA"))
        Assert.Equal("PEREZ, JUAN", d.Rows(0)("NOMBRECLIENTE"))
        Assert.Equal("GOMEZ", d.Rows(0)("DESVENDEDOR"))
    End Sub
    ' Card and credit note numbers as printed on them, with spaces or dashes, are kept as given.
    <Fact>
    Public Sub InsertarMayorista_NumerosDeTarjetaYNotaCredito_SeGuardanComoVienen()
        Dim formas, cheques, tarjetas, notas As DataTable
        CobroCompleto(formas, cheques, tarjetas, notas)
        ' The card and note numbers are replaced with spaced and dashed forms before the sale, so
        ' the test can check they are stored as given.
        tarjetas.Rows(0)("NUMERO") = "4111 1111 1111 1111"
        notas.Rows(0)("NUMERO") = "001-001-0000555"
        Dim cod As Long = Mayorista("0", New DataTable, formas, cheques, tarjetas, notas, New DataTable, "")
        Assert.NotEqual(0L, cod)
        Dim ingreso As Long = CLng(Ejecutar("SELECT CODINGRESO FROM CAJAFACTURASCOBRADAS WHERE CODVENTA = @p0", cod))
        Assert.Equal("4111 1111 1111 1111", venta.DsRecorrerTarjeta(ingreso).Rows(0)("NUMTARJETA"))
        Assert.Equal("001-001-0000555", venta.DsRecorrerNotaCredito(ingreso).Rows(0)("NUMNOTACREDITO"))
    End Sub

    <Fact>
    Public Sub Eliminar_BorraVentaCobroYTarjeta_YDevuelveElStock()
        Dim formas, cheques, tarjetas, notas As DataTable
        CobroCompleto(formas, cheques, tarjetas, notas)
        Dim cod As Long = Mayorista("0", New DataTable, formas, cheques, tarjetas, notas, New DataTable, "")
        Dim ingreso As Long = CLng(Ejecutar("SELECT CODINGRESO FROM CAJAFACTURASCOBRADAS WHERE CODVENTA = @p0", cod))
        Dim codTarjeta As Long = CLng(venta.DsVentasPertenece(cod).Rows(0)("CODVENTA"))
        ' Copy takes a separate table of the lines, because Eliminar uses them to put the stock
        ' back.
        Dim lineas As DataTable = venta.DsRecorrerDetalle(cod).Copy()

        ' Eliminar is given the lines, the instalments, the sale number, the date and the amount
        ' as text. The date and amount are used for the audit row.
        Assert.True(venta.Eliminar(cod, emp.Sucursal, lineas, venta.DsRecorrerCuotas(cod), emp.Codigo, emp.Moneda, "1", "1", _
            "0010020000042", comprobante, emp.Usuario, "10/11/2026", "45.500", cliente))
        ' Deleting the sale also deletes the card company's invoice and its instalments.
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM VENTAS WHERE CODVENTA IN (@p0, @p1)", cod, codTarjeta)))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM VENTASDETALLE WHERE CODVENTA = @p0", cod)))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM FACTURACOBRAR WHERE CODVENTA = @p0", codTarjeta)))
        ' Every cash table tied to the sale's income must be emptied.
        For Each t As String In {"CAJAINGRESOS", "CAJAFACTURASCOBRADAS", "CAJAFORMACOBRO", "CAJACHEQUESRECIBIDOS", "CAJATARJETAS", "CAJANOTACREDITO"}
            Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM " & t & " WHERE CODINGRESO = @p0", ingreso)))
        Next
        ' Stock returns to its starting values: 10 for A and 0 for B.
        Assert.Equal(10D, venta.ProductoSucursal(prodA, emp.Sucursal))
        Assert.Equal(0D, venta.ProductoSucursal(prodB, emp.Sucursal))
        Dim au As DataRow = Fila("SELECT * FROM AUDITORIAMOVIMIENTO WHERE CODEMPRESA = @p0 AND ELIMINAR = 1", emp.Codigo)
        Assert.Equal("CLIENTE : PEREZ JUAN", au("OBSERVACION"))
        Assert.Equal("45.500", au("IMPORTE"))
    End Sub

    <Fact>
    Public Sub Eliminar_VentaACredito_BorraSusCuotasYPresupuestos()
        Dim cuotas As DataTable = Tabla("CUOTA,Importe,VENCIMIENTO")
        cuotas.Rows.Add("1", "45.500", "10/12/2026")
        Dim presupuestos As DataTable = Tabla("CODPRESUPUESTOVENTA")
        ' The quote code is only reserved with Nuevo and has no PRESUPUESTOVENTAS row, yet the
        ' link in VENTASPRESUPUESTO must still be written and then removed.
        presupuestos.Rows.Add(Nuevo("PRESUPUESTOVENTAS", "CODPRESUPUESTO"))
        Dim cod As Long = Mayorista("1", cuotas, New DataTable, New DataTable, New DataTable, New DataTable, presupuestos, "")
        Assert.True(venta.Eliminar(cod, emp.Sucursal, venta.DsRecorrerDetalle(cod).Copy(), venta.DsRecorrerCuotas(cod), emp.Codigo, emp.Moneda, "1", "1", _
            "0010020000042", comprobante, emp.Usuario, "10/11/2026", "45.500", cliente))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM FACTURACOBRAR WHERE CODVENTA = @p0", cod)))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM VENTASPRESUPUESTO WHERE CODVENTA = @p0", cod)))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM VENTAS WHERE CODVENTA = @p0", cod)))
    End Sub

    <Fact>
    Public Sub CambiarDatos_FechaOVendedor_YOtroTipoNoCambiaNada()
        Dim cod As Long = VentaContado()
        Dim otro As Long = Nuevo("VENDEDOR", "CODVENDEDOR")
        Ejecutar("INSERT INTO VENDEDOR (CODVENDEDOR, NUMVENDEDOR, DESVENDEDOR) VALUES (@p0, 'V2', 'LOPEZ')", otro)
        ' The last argument chooses the change: 0 moves the date (here to 15/11/2026) and 1
        ' changes the seller. Each change writes a 'CAMBIO DE DATOS' audit row.
        Assert.True(venta.CambiarDatos(cod, emp.Sucursal, comprobante, emp.Codigo, "0010020000042", emp.Moneda, "1", "1", "10/11/2026", _
            "PEREZ JUAN", "31.000", emp.Usuario, vendedor, "15/11/2026", 0, 0))
        Assert.Equal(New Date(2026, 11, 15), CDate(Ejecutar("SELECT FECHAVENTA FROM VENTAS WHERE CODVENTA = @p0", cod)))
        Assert.True(venta.CambiarDatos(cod, emp.Sucursal, comprobante, emp.Codigo, "0010020000042", emp.Moneda, "1", "1", "15/11/2026", _
            "PEREZ JUAN", "31.000", emp.Usuario, vendedor, "", otro, 1))
        Assert.Equal("LOPEZ", venta.DsRecorrerDescripcion(cod).Rows(0)("DESVENDEDOR"))
        Assert.Equal(2, CInt(Ejecutar("SELECT COUNT(*) FROM AUDITORIAMOVIMIENTO WHERE CODEMPRESA = @p0 AND COMPROBANTE LIKE '%CAMBIO DE DATOS%'", emp.Codigo)))
        ' Kind 2 is not handled. CambiarDatos returns False, and neither the date nor the audit
        ' count changes.
        Assert.False(venta.CambiarDatos(cod, emp.Sucursal, comprobante, emp.Codigo, "0010020000042", emp.Moneda, "1", "1", "15/11/2026", _
            "PEREZ JUAN", "31.000", emp.Usuario, vendedor, "1/1/2027", vendedor, 2))
        Assert.Equal(New Date(2026, 11, 15), CDate(Ejecutar("SELECT FECHAVENTA FROM VENTAS WHERE CODVENTA = @p0", cod)))
        Assert.Equal(2, CInt(Ejecutar("SELECT COUNT(*) FROM AUDITORIAMOVIMIENTO WHERE CODEMPRESA = @p0 AND COMPROBANTE LIKE '%CAMBIO DE DATOS%'", emp.Codigo)))
    End Sub

    <Fact>
    Public Sub Modificar_CambiaElCliente()
        Dim cod As Long = VentaContado()
        Dim otro As Long = NuevoCliente("BENITEZ")
        ' Modificar is given the sale's own code as the last argument, and it must return that
        ' code after changing the client to BENITEZ.
        Assert.Equal(cod, venta.Modificar(emp.Moneda, emp.Usuario, emp.Codigo, CInt(emp.Sucursal), "001", otro, CInt(comprobante), "0010020000042", "", fecha, _
            "1", "1", "31000", "0", "0", "0", "0", CInt(vendedor), 0, "3", New DataTable, New DataTable, "0", "", Ip, 7, "0", _
            New DataTable, New DataTable, New DataTable, New DataTable, New DataTable, 3, "0", "0", cod))
        Assert.Equal("BENITEZ, JUAN", venta.DsRecorrerDescripcion(cod).Rows(0)("NOMBRECLIENTE"))
        Dim au As DataRow = Fila("SELECT * FROM AUDITORIATABLA WHERE CODEMPRESA = @p0 AND MODIFICAR = 1", emp.Codigo)
        ' The audit code joins the sale's code and its number in the format shown.
        Assert.Equal("CODVENTA :" & cod & " ,NROVENTA :0010020000042", au("CODIGO"))
        Assert.Contains("CLIENTE : BENITEZ JUAN", CStr(au("DESCRIPCION")))
    End Sub

    <Fact>
    Public Sub Recorrer_ListaVentasEnvasesYFacturasPendientes()
        Dim a As Long = VentaContado()
        Dim b As Long = VentaContado()
        Dim c As Long = VentaContado()
        ' B is tied to an expedition and c is set to state 5. Both must drop out of
        ' DsRecorrerCodigo, leaving only a.
        Ejecutar("INSERT INTO VENTASEXPEDICION (CODVENTA, CODEXPEDICION) VALUES (@p0, 1)", b)
        Ejecutar("UPDATE VENTAS SET ESTADO = 5 WHERE CODVENTA = @p0", c)
        Dim codigos As DataTable = venta.DsRecorrerCodigo(emp.Codigo)
        Assert.Equal(1, codigos.Rows.Count)
        Assert.Equal(CDec(a), CDec(codigos.Rows(0)("CODVENTA")))
        ' A sale in state 5 is not returned by DsRecorrerDescripcion either.
        Assert.Equal(0, venta.DsRecorrerDescripcion(c).Rows.Count)

        Dim envase As Long = Nuevo("ENVASE", "CODENVASE")
        Ejecutar("INSERT INTO ENVASE (CODENVASE, NUMENVASE, DESENVASE) VALUES (@p0, 'E1', 'CAJON')", envase)
        Ejecutar("INSERT INTO VENTASENVASE (CODVENTA, LINEANUMERO, CODPRODUCTO, CODENVASE, CANTIDAD, PESO, CONTROLARPESO, CONTROLARSTOCK) VALUES (@p0, 0, @p1, @p2, 4, 2.5, 1, 0)", a, prodA, envase)
        Dim env As DataTable = venta.DsRecorrerEnvase(a)
        Assert.Equal(1, env.Rows.Count)
        Assert.Equal("CAJON", env.Rows(0)("DESENVASE"))
        ' SUBTOTAL is quantity times weight: 4 x 2,5 = 10.
        Assert.Equal(10D, CDec(env.Rows(0)("SUBTOTAL")))

        ' The first argument is SQL text appended to the query, and here it excludes b. C (state
        ' 5) is also absent, so only a's number 42 comes back. The reader is read to the end and
        ' then closed.
        Dim dr As SqlClient.SqlDataReader = venta.ObtenerFacturas("AND V.CODVENTA <> " & b & " ORDER BY V.CODVENTA", CStr(emp.Codigo), CInt(comprobante))
        Dim numeros As New List(Of String)
        While dr.Read()
            numeros.Add(CStr(dr("NUMVENTA")))
        End While
        dr.Close()
        Assert.Equal({"0010020000042"}, numeros)
    End Sub

    <Fact>
    Public Sub Productos_DatosPreciosYPrioridad()
        Dim p As DataTable = venta.ProductoDatos(prodA)
        Assert.Equal("PRODUCTO A", p.Rows(0)("DESPRODUCTO"))
        ' ProductoDatos joins the product's discount (5) and VAT (10) rows.
        Assert.Equal(5D, CDec(p.Rows(0)("PORCENTAJEDESCUENTO")))
        Assert.Equal(10D, CDec(p.Rows(0)("PORCENTAJEIVA")))
        Assert.Equal(8000D, CDec(p.Rows(0)("COSTOPP")))

        Dim tipo As Long = Nuevo("TIPOCLIENTE", "CODTIPOCLIENTE")
        ' The retail type is written with trailing spaces, and the test expects OrdenPrioridad to
        ' return only that type with the spaces trimmed.
        Ejecutar("INSERT INTO TIPOCLIENTE (CODTIPOCLIENTE, CODEMPRESA, NUMTIPOCLIENTE, DESTIPOCLIENTE, ORDEN) VALUES (@p0, @p1, 'MIN ', 'MINORISTA ', 1)", tipo, emp.Codigo)
        Ejecutar("INSERT INTO TIPOCLIENTE (CODTIPOCLIENTE, CODEMPRESA, NUMTIPOCLIENTE, DESTIPOCLIENTE, ORDEN) VALUES (@p0, @p1, 'MAY', 'MAYORISTA', 2)", tipo + 1, emp.Codigo)
        Dim pr As DataTable = venta.OrdenPrioridad("CODTIPOCLIENTE", "NUMTIPOCLIENTE", "DESTIPOCLIENTE", "TIPOCLIENTE", emp.Codigo)
        Assert.Equal(1, pr.Rows.Count)
        Assert.Equal("MINORISTA", pr.Rows(0)("DESTIPOCLIENTE"))

        ' The same product has a price in this branch and another in a different branch.
        Ejecutar("INSERT INTO PRECIO (CODPRODUCTO, CODEMPRESA, CODSUCURSAL, CODTIPOCLIENTE, CODPRIORIDAD, CODMONEDA, PRECIOVENTA) VALUES (@p0, @p1, @p2, @p3, 1, @p4, 12500.40)", _
            prodA, emp.Codigo, emp.Sucursal, tipo, emp.Moneda)
        Ejecutar("INSERT INTO PRECIO (CODPRODUCTO, CODEMPRESA, CODSUCURSAL, CODTIPOCLIENTE, CODPRIORIDAD, CODMONEDA, PRECIOVENTA) VALUES (@p0, @p1, @p2, @p3, 1, @p4, 11000)", _
            prodA, emp.Codigo, emp.Sucursal + 1000, tipo, emp.Moneda)
        Dim precios As DataTable = venta.ProductoPrecio(prodA, emp.Codigo, emp.Sucursal)
        Assert.Equal(1, precios.Rows.Count)
        ' The price 12.500,40 reads back as 12.500, and only this branch's row is returned.
        Assert.Equal(12500D, CDec(precios.Rows(0)("PRECIOVENTA")))
        ' Branch 0 returns the prices of all branches.
        Assert.Equal(2, venta.ProductoPrecio(prodA, emp.Codigo, 0).Rows.Count)
        Assert.Equal(10D, venta.ProductoSucursal(prodA, emp.Sucursal))
        ' A product with no branch row reads as 0 stock.
        Assert.Equal(0D, venta.ProductoSucursal(prodB, emp.Sucursal))
    End Sub
End Class
