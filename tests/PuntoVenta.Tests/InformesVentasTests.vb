' Report jobs of TalnoTec.Informes on sales and collections: invoice and dispatch control, collection
' hand-in, summary of values, receipts and the fuel-station cash count.
Public Class InformesVentasTests
    ''' <summary>
    ''' A company of its own for each test; every report below is bound to it through Informe.
    ''' </summary>
    Private ReadOnly emp As New Empresa
    ''' <summary>
    ''' One sales object shared by Contado, Credito and VentaCaja.
    ''' </summary>
    Private ReadOnly venta As New SentVentas.Ventas
    Private ReadOnly cliente, comprobante, recibo, vendedor, producto, caja, turno As Long
    Private ReadOnly efe, che, vale, banco, estadoCheque As Long
    ''' <summary>
    ''' Terminal key of the stamp row below; every sale passes it, so their numbers come from that
    ''' row.
    ''' </summary>
    Private Const Ip As String = "PC1"
    ''' <summary>
    ''' Dia must stay the dd/MM/yyyy form of fecha: sales are dated with fecha, while report filters
    ''' and expected values use Dia.
    ''' </summary>
    Private Const Dia As String = "10/11/2026"
    Private ReadOnly fecha As New Date(2026, 11, 10)

    ' A client in a zone, an invoice stamp at terminal PC1, a product, box C1 of the branch, shift T1,
    ' and the payment forms cash, cheque and voucher (a "defined" form).
    Sub New()
        ' The client's zone, whose name the collection report shows.
        Dim zona As Long = Nuevo("ZONA", "CODZONA")
        Ejecutar("INSERT INTO ZONA (CODZONA, CODEMPRESA, NUMZONA, DESZONA) VALUES (@p0, @p1, 'Z1', 'CENTRO')", zona, emp.Codigo)
        cliente = Nuevo("CLIENTES", "CODCLIENTE")
        ' An ID number but no RUC, which the second receipt format prints; client number C7 is
        ' used as the client range and appears on receipts.
        Ejecutar("INSERT INTO CLIENTES (CODCLIENTE, CODEMPRESA, NUMCLIENTE, APELLIDO, NOMBRE, RUC, NUMCEDULA, CODZONA, CLIENTEEXENTO) " & _
            "VALUES (@p0, @p1, 'C7', 'PEREZ', 'JUAN', '', '1234567', @p2, 0)", cliente, emp.Codigo, zona)
        comprobante = Nuevo("TIPOCOMPROBANTE", "CODCOMPROBANTE")
        Ejecutar("INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, CODEMPRESA, NUMTIPOCOMPRO, DESCOMPROBANTE, NCREDITO) VALUES (@p0, @p1, 'FAC', 'FACTURA', 0)", comprobante, emp.Codigo)
        recibo = Nuevo("TIPOCOMPROBANTE", "CODCOMPROBANTE")
        Ejecutar("INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, CODEMPRESA, NUMTIPOCOMPRO, DESCOMPROBANTE, NCREDITO) VALUES (@p0, @p1, 'REC', 'RECIBO', 0)", recibo, emp.Codigo)
        ' ULTIMO 41 makes the first sale of a test 0010020000042 and the next 0010020000043, with
        ' the "001" and "002" each sale passes.
        Ejecutar("INSERT INTO DETPC (CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, IP, NROTIMBRADO, ULTIMO) VALUES (@p0, @p1, @p2, @p3, '12345678', 41)", emp.Codigo, emp.Sucursal, comprobante, Ip)
        vendedor = Nuevo("VENDEDOR", "CODVENDEDOR")
        Ejecutar("INSERT INTO VENDEDOR (CODVENDEDOR, NUMVENDEDOR, DESVENDEDOR) VALUES (@p0, 'V1', 'GOMEZ')", vendedor)
        Dim iva As Long = Nuevo("IVA", "CODIVA")
        ' 0% VAT with coefficient 1, so the product sells exempt.
        Ejecutar("INSERT INTO IVA (CODIVA, PORCENTAJEIVA, COHEFICIENTE) VALUES (@p0, 0, 1)", iva)
        producto = Nuevo("PRODUCTOS", "CODPRODUCTO")
        ' Contado finds the product by this barcode, "780" plus its key.
        Ejecutar("INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODIGOBARRA, DESPRODUCTO, CODIVA, CODMONEDA, COSTOPP, ULTIMOCOSTO) " & _
            "VALUES (@p0, @p1, @p2, 'ACEITE 1L', @p3, @p4, 6000, 6100)", producto, emp.Codigo, "780" & producto, iva, emp.Moneda)
        caja = Nuevo("CAJA", "NUMCAJA")
        ' NUMEROCAJA 'C1' is the text the report ranges use; the key goes to sales and closings.
        Ejecutar("INSERT INTO CAJA (NUMCAJA, NUMEROCAJA, CODEMPRESA, CODSUCURSAL, CODCOBRADOR) VALUES (@p0, 'C1', @p1, @p2, @p3)", caja, emp.Codigo, emp.Sucursal, emp.Cobrador)
        turno = Nuevo("TURNO", "CODTURNO")
        Ejecutar("INSERT INTO TURNO (CODTURNO, CODEMPRESA, NUMTURNO, DESTURNO, INDICE) VALUES (@p0, @p1, 'T1', 'MAÑANA', 1)", turno, emp.Codigo)
        efe = Nuevo("TIPOFORMACOBRO", "CODFORCOBRO")
        ' Cheque and voucher take the two keys after efe, which must still be free.
        che = efe + 1
        vale = efe + 2
        For Each f As Object() In {New Object() {efe, "EFE", "EFECTIVO"}, New Object() {che, "CHE", "CHEQUE"}, New Object() {vale, "VAL", "VALE"}}
            Ejecutar("INSERT INTO TIPOFORMACOBRO (CODFORCOBRO, CODEMPRESA, NUMFORCOBRO, DESFORCOBRO) VALUES (@p0, @p1, @p2, @p3)", f(0), emp.Codigo, f(1), f(2))
        Next
        banco = Nuevo("BANCO", "CODBANCO")
        Ejecutar("INSERT INTO BANCO (CODBANCO, NUMBANCO, DESBANCO) VALUES (@p0, 'B1', 'BANCO UNO')", banco)
        ' Currency number GS, printed as "GS" on receipts and "GS." in the collection reports.
        Ejecutar("UPDATE MONEDA SET NUMMONEDA = 'GS' WHERE CODMONEDA = @p0", emp.Moneda)
        estadoCheque = Nuevo("ESTADOCHEQUE", "CODESTADO")
        ' State given to the cheques received in VentaCaja.
        Ejecutar("INSERT INTO ESTADOCHEQUE (CODESTADO, CODEMPRESA, NUMESTADO, DESESTADO) VALUES (@p0, @p1, '0', 'EN CARTERA')", estadoCheque, emp.Codigo)
    End Sub

    Private Function Informe() As TalnoTec.Informes
        ' A new report per call, with the company code and the description the headers print as
        ' Campo1.
        Return New TalnoTec.Informes() With {.empCodigo = emp.Codigo, .empDescripcion = "EMPRESA " & emp.Codigo}
    End Function

    ' A counter sale at box C1, shift T1: 2 x the product at 12.500, paid in cash (25.000).
    Private Function Contado(Optional ByVal estado As Integer = 0) As Long
        ' The counter sale names the product by barcode (CODIGO), not by key.
        Dim detalles As DataTable = Tabla("CODIGO,Cantidad_AFacturar,Precio,Cantidad")
        detalles.Rows.Add("780" & producto, "2", "12.500", "2")
        ' "25000" is 2 x 12.500; estado 1 makes a voided sale, listed as "ANULADO" with no
        ' amounts.
        Return venta.Insertar(emp.Moneda, emp.Usuario, emp.Codigo, CInt(emp.Sucursal), "001", cliente, CInt(comprobante), "", "", fecha, _
            "1", "1", "25000", "0", "0", "0", "0", CInt(vendedor), estado, "1", detalles, New DataTable, "0", "", Ip, caja, "0", _
            New DataTable, New DataTable, New DataTable, New DataTable, New DataTable, turno, "0", "0", 0, "001", "002", "", "1", "0", "0", "0")
    End Function

    ' A credit sale of 4 x the product at 10.000 (40.000), one instalment due a month later.
    Private Function Credito() As Long
        Dim lineas As DataTable = Tabla("Cantidad,PrecioVentaBruto,PrecioVentaNeto,PrecioVentaLista,CostoPromedio,UltimoCosto,PorIva,PorDesc,PorcenComi,Exenta,Gravada,CodProducto,CodMonedaProducto")
        ' 4 x 10.000 = 40.000, all exempt, at cost 6.000 and last cost 6.100.
        lineas.Rows.Add("4", "10.000", "10.000", "10.000", "6.000", "6.100", "0", "0", "0", "40.000", "0", producto, emp.Moneda)
        Dim cuotas As DataTable = Tabla("CUOTA,Importe,VENCIMIENTO")
        cuotas.Rows.Add("1", "40.000", "10/12/2026")
        ' Modalidad "1" makes it a credit sale.
        Return venta.Insertar_Mayorista(emp.Moneda, emp.Usuario, emp.Codigo, CInt(emp.Sucursal), "001", cliente, CInt(comprobante), "", "", fecha, _
            "1", "1", "40000", "0", "0", "0", "0", CInt(vendedor), 0, "1", lineas, cuotas, "1", "", Ip, caja, "0", _
            New DataTable, New DataTable, New DataTable, New DataTable, New DataTable, turno, "0", "0", 0, "001", "002", "", 0, 0, 0, "0")
    End Function

    ' The collector's receipt 001-0000001 for the credit sale (and the others given): 20.000 cash (in
    ' the banknotes given), a 10.000 cheque and 10.000 in two vouchers, applied to its instalment.
    Private Function Cobro(ByVal codVenta As Long, Optional ByVal dia As String = Dia, Optional ByVal billetes As DataTable = Nothing,
                           Optional ByVal cobrador As Long = 0, Optional ByVal otras As Long() = Nothing) As Long
        ' 20.000 + 10.000 + 10.000 = 40.000, the receipt total passed below.
        Dim formas As DataTable = Tabla("importe,CodMoneda,CODTIPOCOBRO,cotizacion1,cotizacion2,DecimalMonedaPrincipal")
        formas.Rows.Add("20.000", emp.Moneda, efe, "1", "1", "0")
        formas.Rows.Add("10.000", emp.Moneda, che, "1", "1", "0")
        formas.Rows.Add("10.000", emp.Moneda, vale, "1", "1", "0")
        Dim facturas As DataTable = Tabla("impRecibo,CODMONEDA,COTIZACIONDEBITO,Importe,SALDOMONEDAPRINCIPAL,CUOTA,CotizacionDia,CantidadDecimales,CodPagare,Codventa")
        ' Sale codes equal to zero are dropped, so Cobro(0) makes a receipt that pays no invoice;
        ' each invoice row applies 40000 to instalment 1.
        For Each v As Long In {codVenta}.Concat(If(otras, New Long() {})).Where(Function(c) c <> 0)
            facturas.Rows.Add("40000", emp.Moneda, "1", "40000", "40000", "1", "1", "0", "0", v)
        Next
        Dim cheques As DataTable = Tabla("importe,cotizacion1,cotizacion2,codmoneda,codTipoFP,codbanco,Vencimiento,numerocheque,librador")
        ' The cheque behind the 10.000 cheque line, with its bank, due day, number and drawer.
        cheques.Rows.Add("10.000", "1", "1", emp.Moneda, che, banco, "20/11/2026", "000123", "ACME S.A.")
        Dim definidos As DataTable = Tabla("importe,cotizacion1,cotizacion2,codmoneda,codTipoFP,DesDefinido")
        ' The two vouchers, 6.000 + 4.000, split the 10.000 voucher line.
        definidos.Rows.Add("6.000", "1", "1", emp.Moneda, vale, "Vale a")
        definidos.Rows.Add("4.000", "1", "1", emp.Moneda, vale, "Vale b")
        ' The receipt number is fixed, so all receipts of one test share it; dia goes both as the
        ' receipt date and as a later date argument; without billetes an empty LINEACOBRO table is
        ' sent.
        Return New ZalroRex.Cobranzas().Insertar_Recibo(emp.Usuario, emp.Sucursal, emp.Codigo, recibo, "001-0000001", "1", dia, 0D, emp.Moneda, "1", "1", _
            cliente, If(cobrador = 0, emp.Cobrador, cobrador), formas, facturas, cheques, Tabla("importe"), Tabla("importe"), definidos, 0, 0D, dia, "40.000", If(billetes, Tabla("LINEACOBRO")))
    End Function

    ' The one row of t that filtro selects.
    Private Shared Function Una(ByVal t As DataTable, ByVal filtro As String) As DataRow
        ' Select takes a DataTable filter expression; the assertion fails the test unless exactly
        ' one row matches.
        Dim filas As DataRow() = t.Select(filtro)
        Assert.Equal(1, filas.Length)
        Return filas(0)
    End Function

    <Fact>
    Public Sub InfControlFacturas_ContadoCreditoAnuladaYNoCobrada()
        ' Number 42, cash.
        Contado()
        ' Number 43, credit.
        Credito()
        ' Number 44, voided.
        Contado(1)
        ' Number 45, cash, whose collection is removed below.
        Dim d As Long = Contado()
        ' d's cash income is not in the till: the sale shows as not collected.
        Ejecutar("DELETE FROM CAJAFACTURASCOBRADAS WHERE CODVENTA = @p0", d)
        ' Report currency is the company's with rate "1" and 0 decimals, so amounts come out as
        ' stored.
        Dim ds As DataSet = Informe().infControlFacturas("1", "1", Dia, Dia, emp.Moneda, "GUARANIES", "1", 0, _
            " AND V.CODEMPRESA = " & emp.Codigo, 0, "C1", "T1", "T1", "")
        Dim filas As DataRowCollection = ds.Tables("Detalle").Rows
        ' One row per sale in number order, the voided one included.
        Assert.Equal(4, filas.Count)
        Assert.Equal(CStr(emp.Sucursal), filas(0)("Campo1"))
        Assert.Equal("CENTRAL " & emp.Sucursal, filas(0)("Campo2"))
        Assert.Equal(Dia, filas(0)("Campo3"))
        Assert.Equal("PEREZ JUAN", filas(0)("Campo4"))
        Assert.Equal("FAC - 0010020000042", filas(0)("Campo5"))
        Assert.Equal("USUARIO " & emp.Usuario, filas(0)("Campo6"))
        ' Cash amounts go to Numero2 and credit amounts to Numero3.
        Assert.Equal(25000D, CDec(filas(0)("Numero2")))
        Assert.Equal(0D, CDec(filas(0)("Numero3")))
        Assert.Equal("FAC - 0010020000043", filas(1)("Campo5"))
        Assert.Equal("PEREZ JUAN", filas(1)("Campo4"))
        Assert.Equal(0D, CDec(filas(1)("Numero2")))
        Assert.Equal(40000D, CDec(filas(1)("Numero3")))
        ' The voided sale keeps its row but shows "ANULADO" in place of the client, with zero
        ' amounts.
        Assert.Equal("ANULADO", filas(2)("Campo4"))
        Assert.Equal(0D, CDec(filas(2)("Numero2")))
        Assert.Equal(0D, CDec(filas(2)("Numero3")))
        ' The uncollected cash sale still shows its 25.000.
        Assert.Equal("NO COBRADO", filas(3)("Campo4"))
        Assert.Equal(25000D, CDec(filas(3)("Numero2")))
        Dim cab As DataRow = ds.Tables("Cabecera").Rows(0)
        Assert.Equal("EMPRESA " & emp.Codigo, cab("Campo1"))
        Assert.Equal(Dia, cab("Campo4"))
        Assert.Equal("GUARANIES", cab("Campo6"))
        Assert.Equal("C1", cab("Campo7"))
        ' Header Numero2 holds the report's rate as a number.
        Assert.Equal(1D, CDec(cab("Numero2")))
    End Sub

    <Fact>
    Public Sub InfControlFacturas_EnOtraMonedaConvierteConLaCotizacionDelInforme()
        Contado()
        ' A currency key other than the sale's, rate "7.000" and 2 decimals: 25.000 / 7.000 =
        ' 3,5714, shown as 3.57.
        Dim ds As DataSet = Informe().infControlFacturas("1", "1", Dia, Dia, emp.Moneda + 1000, "DOLARES", "7.000", 2, _
            " AND V.CODEMPRESA = " & emp.Codigo, 0, "C1", "T1", "T1", "")
        Assert.Equal(3.57D, CDec(ds.Tables("Detalle").Rows(0)("Numero2")))
        Assert.Equal(7000D, CDec(ds.Tables("Cabecera").Rows(0)("Numero2")))
    End Sub

    <Fact>
    Public Sub InfControlExpedicion_ListaLasExpedicionesContadoYCredito()
        ' Number, ticket, payment mode and exempt total per dispatch; every dispatch has a 5.000
        ' discount.
        For Each e As Object() In {New Object() {15, "T-0015", 1, 60000D}, New Object() {16, "T-0016", 0, 20000D}}
            Ejecutar("INSERT INTO EXPEDICION (CODEXPEDICION, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMEXPEDICION, NROTICKET, FECHAEXPEDICION, CODCLIENTE, CODUSUARIO, " & _
                "CODMONEDA, COTIZACION1, MODALIDADPAGO, ESTADO, TOTALEXENTA, TOTALGRAVADA, TOTALIVA, TOTALDESCUENTO, NUMCAJA, CODTURNO) " & _
                "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, 1, @p10, 0, @p11, 0, 0, 5000, @p12, @p13)", _
                Nuevo("EXPEDICION", "CODEXPEDICION"), emp.Codigo, emp.Sucursal, comprobante, e(0), e(1), fecha, cliente, emp.Usuario, emp.Moneda, e(2), e(3), caja, turno)
        Next
        ' The last two arguments give the client range C7 to C7.
        Dim ds As DataSet = Informe().infControlExpedicion("1", "1", Dia, Dia, emp.Moneda, "GUARANIES", "1", 0, " AND V.CODEMPRESA = " & emp.Codigo, _
            0, "C1", "T1", "T1", "", "C7", "C7")
        Dim filas As DataRowCollection = ds.Tables("Detalle").Rows
        Assert.Equal(2, filas.Count)
        Assert.Equal("PEREZ JUAN", filas(0)("Campo4"))
        ' Campo5 joins the voucher type number and the dispatch number as "FAC- 15".
        Assert.Equal("FAC- 15", filas(0)("Campo5"))
        Assert.Equal("T-0015", filas(0)("Campo7"))
        Assert.Equal(0D, CDec(filas(0)("Numero2")))
        ' Mode 1 counts as credit: 60.000 - 5.000 = 55.000 in Numero3.
        Assert.Equal(55000D, CDec(filas(0)("Numero3")))
        Assert.Equal("FAC- 16", filas(1)("Campo5"))
        ' Mode 0 counts as cash: 20.000 - 5.000 = 15.000 in Numero2.
        Assert.Equal(15000D, CDec(filas(1)("Numero2")))
        Assert.Equal(0D, CDec(filas(1)("Numero3")))
        Assert.Equal("C7", ds.Tables("Cabecera").Rows(0)("Campo11"))
    End Sub

    <Fact>
    Public Sub InfConsultaVerificacionStock_CopiaElDetalleOrdenadoPorDescripcion()
        Dim det As DataTable = Tabla("codigo,descripcion,cantidad_afacturar,precio,total_importe")
        det.Rows.Add("002", "NAFTA 95", "10", "7000", "70000")
        det.Rows.Add("001", "ACEITE 1L", "2", "20000", "40000")
        ' The schema file sits next to the test binaries; the other arguments fill the header.
        Dim ds As DataSet = Informe().infConsultaVerificacionStock(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DsInforme.xsd"), _
            emp.Codigo, "EMPRESA", emp.Sucursal, "CENTRAL", "C1", "MAÑANA", "7", Dia, det)
        Dim filas As DataRowCollection = ds.Tables("Detalle").Rows
        Assert.Equal(2, filas.Count)
        ' ACEITE comes first: rows are ordered by description, not by the order given.
        Assert.Equal("001", filas(0)("Campo1"))
        Assert.Equal("ACEITE 1L", filas(0)("Campo2"))
        ' The text quantity, price and total come back as numbers.
        Assert.Equal(2D, CDec(filas(0)("Numero1")))
        Assert.Equal(20000D, CDec(filas(0)("Numero2")))
        Assert.Equal(40000D, CDec(filas(0)("Numero3")))
        Assert.Equal("NAFTA 95", filas(1)("Campo2"))
        Dim cab As DataRow = ds.Tables("Cabecera").Rows(0)
        Assert.Equal("CENTRAL", cab("Campo2"))
        Assert.Equal("MAÑANA", cab("Campo4"))
        Assert.Equal(Dia, cab("Campo6"))
    End Sub

    <Fact>
    Public Sub InfRendicionCobranzas_CadaFormaYFacturaDelRecibo()
        Dim cod As Long = Cobro(Credito())
        Assert.NotEqual(0L, cod)
        Dim ds As DataSet = Informe().InfRendicionCobranzas(emp.Moneda, "GUARANIES", 1D, 0, "", "", "", "", "", "", "", "", Dia, "", emp.Moneda, _
            " AND C.FECHACOBRO = '" & Dia & "'")
        Dim t As DataTable = ds.Tables("Detalle")
        ' Five rows, each of the selections below matching exactly one of them.
        Assert.Equal(5, t.Rows.Count)
        For Each f As DataRow In t.Rows
            ' Every row repeats the receipt key, collector, date, receipt type and number, client,
            ' zone, and the 40.000 total in Numero4 and Numero5.
            Assert.Equal(CStr(cod), f("Campo5"))
            Assert.Equal(CStr(emp.Cobrador), f("Campo7"))
            Assert.Equal(Dia, f("Campo13"))
            Assert.Equal("REC", f("Campo14"))
            Assert.Equal("001-0000001", f("Campo15"))
            Assert.Equal("PEREZ JUAN", f("Campo16"))
            Assert.Equal("CENTRO", f("Campo17"))
            Assert.Equal("COBRADOR " & emp.Cobrador, f("Campo18"))
            Assert.Equal(40000D, CDec(f("Numero4")))
            Assert.Equal(40000D, CDec(f("Numero5")))
        Next
        Dim efectivo As DataRow = Una(t, "Campo1 = 'EFECTIVO'")
        Assert.Equal("GS.", efectivo("Campo11"))
        Assert.Equal(20000D, CDec(efectivo("Numero1")))
        Dim cheque As DataRow = Una(t, "Campo1 = 'CHEQUE'")
        ' The cheque row adds bank, cheque number and due day.
        Assert.Equal("BANCO UNO", cheque("Campo2"))
        Assert.Equal("000123", cheque("Campo3"))
        Assert.Equal("20/11/2026", cheque("Campo10"))
        Assert.Equal(10000D, CDec(cheque("Numero1")))
        ' Each voucher keeps its own row under its description.
        Assert.Equal(6000D, CDec(Una(t, "Campo1 = 'VALE' AND Campo2 = 'Vale a'")("Numero1")))
        Assert.Equal(4000D, CDec(Una(t, "Campo1 = 'VALE' AND Campo2 = 'Vale b'")("Numero1")))
        ' The paid invoice: number, date, amount and rate 1.
        Dim factura As DataRow = Una(t, "Campo6 = 'FAC'")
        Assert.Equal("0010020000042", factura("Campo8"))
        Assert.Equal(Dia, factura("Campo9"))
        Assert.Equal(40000D, CDec(factura("Numero2")))
        Assert.Equal(1D, CDec(factura("Numero3")))
        Dim cab As DataRow = ds.Tables("Cabecera").Rows(0)
        Assert.Equal("GUARANIES", cab("Campo7"))
        Assert.Equal(Dia, cab("Campo14"))
        Assert.Equal("Todos", cab("Campo6"))
        Assert.Equal("Todos", cab("Campo19"))
    End Sub

    <Fact>
    Public Sub InfRendicionCobranzasFormaCobro_TotalesPorFormaDelCobradorEnElDia()
        Cobro(Credito())
        ' Date range Dia to Dia, with no extra SQL condition.
        Dim ds As DataSet = Informe().InfRendicionCobranzasFormaCobro(emp.Moneda, "GUARANIES", 1D, 0, "", "", "", "", "", "", "", "", Dia, Dia, emp.Moneda)
        Dim t As DataTable = ds.Tables("Detalle")
        ' One row per payment line: cash, cheque and the two vouchers.
        Assert.Equal(4, t.Rows.Count)
        For Each f As DataRow In t.Rows
            Assert.Equal(CStr(emp.Cobrador), f("Campo7"))
            Assert.Equal("COBRADOR " & emp.Cobrador, f("Campo18"))
            Assert.Equal(Dia, f("Campo13"))
            Assert.Equal(40000D, CDec(f("Numero4")))
        Next
        ' Amounts by form match the receipt: 20.000 cash, 10.000 cheque, 6.000 for the first
        ' voucher.
        Assert.Equal(20000D, CDec(Una(t, "Campo1 = 'EFECTIVO'")("Numero1")))
        Assert.Equal("GS.", Una(t, "Campo1 = 'EFECTIVO'")("Campo11"))
        Assert.Equal("000123", Una(t, "Campo1 = 'CHEQUE'")("Campo3"))
        Assert.Equal(10000D, CDec(Una(t, "Campo1 = 'CHEQUE'")("Numero1")))
        Assert.Equal(6000D, CDec(Una(t, "Campo2 = 'Vale a'")("Numero1")))
        Assert.Equal(Dia, ds.Tables("Cabecera").Rows(0)("Campo6"))
    End Sub

    <Fact>
    Public Sub InfResumenValores_CierreDeCajaYCobrosACreditoPorForma()
        Cobro(Credito())
        Dim saldo As DataTable = Tabla("CodForCobro,CodMoneda,Cotizacion1,Cotizacion2,Importe")
        ' Closing balances of the box: 150.000 cash and 30.000 in cheques.
        saldo.Rows.Add(efe, emp.Moneda, "1", "1", "150.000")
        saldo.Rows.Add(che, emp.Moneda, "1", "1", "30.000")
        ' Closes box C1 for shift T1 on Dia, with opening 0.
        Assert.True(New SentCierreCaja.CierreCaja().RealizarCierre(caja, emp.Cobrador, emp.Usuario, emp.Codigo, Dia, saldo, emp.Sucursal, turno, 0))
        ' The first condition picks the closings and the second the credit collections of the day;
        ' the last argument is the rate printed in header Numero1.
        Dim ds As DataSet = Informe().InfResumenValores(Dia, Dia, "", "", "", "", CInt(emp.Moneda), "GUARANIES", 1D, _
            " AND CC.FECCIERRE = '" & Dia & "'", " AND C.FECHACOBRO = '" & Dia & "'", 1)
        Dim f As DataRowCollection = ds.Tables("Detalle").Rows
        ' Two closing rows and four collection rows.
        Assert.Equal(6, f.Count)
        ' Closing rows come first, then collections; within each, forms sort by their code text:
        ' CHE, EFE, VAL.
        Assert.Equal({"CHE", "EFE", "CHE", "EFE", "VAL", "VAL"}, f.Cast(Of DataRow).Select(Function(r) CStr(r("Campo4")).Substring(0, 3)).ToArray())
        Assert.Equal("COBRO DE FACTURAS CONTADO", f(0)("Campo2"))
        ' The closing's 30.000 in cheques.
        Assert.Equal(30000D, CDec(f(0)("Numero1")))
        Assert.Equal("EFE - EFECTIVO", f(1)("Campo4"))
        Assert.Equal("GUARANIES", f(1)("Campo3"))
        ' 150.000 counted cash at the closing.
        Assert.Equal(150000D, CDec(f(1)("Numero4")))
        Assert.Equal("COBRO DE FACTURAS CRÉDITO", f(2)("Campo2"))
        Assert.Equal("BANCO UNO", f(2)("Campo5"))
        Assert.Equal("000123", f(2)("Campo6"))
        ' The collected cheque, with bank and number.
        Assert.Equal(10000D, CDec(f(2)("Numero3")))
        ' 20.000 collected in cash.
        Assert.Equal(20000D, CDec(f(3)("Numero1")))
        Assert.Equal(0D, CDec(f(3)("Numero4")))
        Assert.Equal("Vale a", f(4)("Campo5"))
        ' The first voucher row shows the whole 10.000 line in Numero1 and its own 6.000 in
        ' Numero3; the second row's Numero4 holds 4.000.
        Assert.Equal(10000D, CDec(f(4)("Numero1")))
        Assert.Equal(6000D, CDec(f(4)("Numero3")))
        Assert.Equal(4000D, CDec(f(5)("Numero4")))
        Assert.Equal(1D, CDec(ds.Tables("Cabecera").Rows(0)("Numero1")))
    End Sub

    ' Cash counted in the same banknote on two receipts of the collector, and a receipt of another
    ' collector that day, which the conditions leave out.
    <Fact>
    Public Sub InfResumenValores_BilletesDeVariosRecibosYSoloLosCobrosPedidos()
        Dim billete As Long = Nuevo("BILLETES", "CODBILLETE")
        Ejecutar("INSERT INTO BILLETES (CODBILLETE, NUMBILLETE, DESBILLETE) VALUES (@p0, 'B10', 'DIEZ MIL')", billete)
        Dim billetes As DataTable = Tabla("LINEACOBRO,VALOR,CODBILLETE,CANTIDAD")
        billetes.Rows.Add("0", "10.000", billete, "2")
        ' Two receipts of emp's collector with the same notes.
        Cobro(Credito(), billetes:=billetes)
        Cobro(Credito(), billetes:=billetes)
        Dim otro As Long = Nuevo("COBRADOR", "CODCOBRADOR")
        ' The other collector's number is its key as text.
        Ejecutar("INSERT INTO COBRADOR (CODCOBRADOR, NUMCOBRADOR, DESCOBRADOR, CODEMPRESA) VALUES (@p0, @p1, 'OTRO', @p2)", otro, CStr(otro), emp.Codigo)
        ' A third receipt under that collector, same day.
        Cobro(Credito(), cobrador:=otro)
        ' No closing condition; collections are limited to the day and emp's collector.
        Dim ds As DataSet = Informe().InfResumenValores(Dia, Dia, "", "", "", "", CInt(emp.Moneda), "GUARANIES", 1D, "", _
            " AND C.FECHACOBRO = '" & Dia & "' AND CO.CODCOBRADOR = " & emp.Cobrador, 1)
        Dim efectivo As DataRow = Una(ds.Tables("Detalle"), "Campo4 = 'EFE - EFECTIVO'")
        Assert.Equal("B10", efectivo("Campo5"))
        ' The same note on both receipts adds up: 2 + 2 = 4 notes of 10.000 = 40.000, cash of
        ' those two receipts only.
        Assert.Equal({40000D, 4D, 10000D, 40000D}, {1, 2, 3, 4}.Select(Function(n) CDec(efectivo("Numero" & n))))
        ' Two cheques of 10.000; the third receipt's is left out.
        Assert.Equal(20000D, CDec(Una(ds.Tables("Detalle"), "Campo4 = 'CHE - CHEQUE'")("Numero1")))
    End Sub

    ' Fourteen invoices paid by one receipt of four payment lines: one detail line each.
    <Fact>
    Public Sub Recibos_MasFacturasQueLineas()
        Dim ventas As Long() = Enumerable.Range(1, 14).Select(Function(i) Credito()).ToArray()
        ' One receipt pays all fourteen, through otras.
        Dim ds As DataSet = Informe().impRecibo2(Cobro(ventas(0), otras:=ventas.Skip(1).ToArray()))
        Dim d As DataRowCollection = ds.Tables("Detalle").Rows
        ' Fourteen detail lines, though the receipt has four payment lines.
        Assert.Equal(14, d.Count)
        ' The last line carries the fourteenth sale's number.
        Assert.Equal(Ejecutar("SELECT NUMVENTA FROM VENTAS WHERE CODVENTA = @p0", ventas(13)), d(13)("Campo15"))
        Assert.Equal(40000D, CDec(d(13)("Numero7")))
        Assert.Equal(1, ds.Tables("Cabecera").Rows.Count)
    End Sub

    <Fact>
    Public Sub Recibos_DatosDelReciboConSuImporteEnLetrasYLasFacturasQuePago()
        Dim cod As Long = Cobro(Credito())
        Dim ventas As DataTable = Informe().RetornaVentasCobradas(CStr(cod))
        Assert.Equal(1, ventas.Rows.Count)
        ' FECHAVENTA comes as month and year only.
        Assert.Equal("11/2026", ventas.Rows(0)("FECHAVENTA"))
        Assert.Equal("FACTURA", ventas.Rows(0)("DESCOMPROBANTE"))

        Dim d1 As DataTable = Informe().impRecibo(cod).Tables("Detalle")
        ' One row per payment line.
        Assert.Equal(4, d1.Rows.Count)
        For Each f As DataRow In d1.Rows
            Assert.Equal("( 001-0000001 )", f("Campo2"))
            Assert.Equal("COBRO FACTURA 11/2026", f("Campo4"))
            ' Day, 24 spaces, month name in capitals, 23 spaces, last two digits of the year.
            Assert.Equal("10" & Space(24) & "NOVIEMBRE" & Space(23) & "26", f("Campo5"))
            Assert.Equal("PEREZ JUAN ( C7 )", f("Campo6"))
            ' The 40.000 in words.
            Assert.Equal("CUARENTA MIL .------", f("Campo9"))
            Assert.Equal("( OPERADOR :USUARIO " & emp.Usuario & " )", f("Campo10"))
            Assert.Equal(40000D, CDec(f("Numero9")))
        Next

        ' The RUC is set here so the second format has one to print.
        Ejecutar("UPDATE EMPRESA SET RUCCONTRIBUYENTE = '80012345-6' WHERE CODEMPRESA = @p0", emp.Codigo)
        Dim ds2 As DataSet = Informe().impRecibo2(cod)
        Dim d2 As DataRowCollection = ds2.Tables("Detalle").Rows
        ' Thirteen rows for four payment lines and one invoice; the fifth has an empty Campo11.
        Assert.Equal(13, d2.Count)
        Assert.Equal("80012345-6", d2(0)("Campo16"))    ' the RUC of the report's company
        ' The cheque line comes first with its number, then cash and the two vouchers in capitals.
        Assert.Equal({"000123", "EFECTIVO", "VALE A", "VALE B", ""}, d2.Cast(Of DataRow).Take(5).Select(Function(r) CStr(r("Campo11"))).ToArray())
        Assert.Equal("001-0000001", d2(0)("Campo2"))
        Assert.Equal("10 DE NOVIEMBRE DE 2026", d2(0)("Campo5"))
        Assert.Equal("1234567", d2(0)("Campo7"))
        Assert.Equal("BANCO UNO", d2(0)("Campo12"))
        Assert.Equal("20/11/2026", d2(0)("Campo13"))
        Assert.Equal("GS", d2(0)("Campo20"))
        Assert.Equal({10000D, 20000D, 5000D, 5000D}, d2.Cast(Of DataRow).Take(4).Select(Function(r) CDec(r("Numero8"))).ToArray())
        ' The invoice it paid, on the first line.
        Assert.Equal(Dia, d2(0)("Campo14"))
        Assert.Equal("0010020000042", d2(0)("Campo15"))
        Assert.Equal(40000D, CDec(d2(0)("Numero7")))
        Assert.Equal("GS", d2(0)("Campo3"))
        ' The invoice fields are filled only on the line that carries the invoice.
        Assert.True(IsDBNull(d2(1)("Campo14")))
        Dim cab As DataRow = ds2.Tables("Cabecera").Rows(0)
        ' The header prefixes the amount in words with the currency name.
        Assert.Equal("GUARANIES CUARENTA MIL .------", cab("Campo9"))
        Assert.Equal(40000D, CDec(cab("Numero9")))
    End Sub

    ' A receipt that pays no invoice, dated with a one-digit day and month.
    <Fact>
    Public Sub Recibos_CobroAnticipado()
        ' No sale, so no invoice is paid; the date has a one-digit day and month.
        Dim cod As Long = Cobro(0, "5/3/2026")
        Dim d1 As DataTable = Informe().impRecibo(cod).Tables("Detalle")
        Assert.Equal(4, d1.Rows.Count)
        ' "COBRO ANTICIPADO " replaces the invoice text, trailing space included.
        Assert.Equal("COBRO ANTICIPADO ", d1.Rows(0)("Campo4"))
        ' The one-digit day is not padded, and the gap after it is still 24 spaces.
        Assert.Equal("5" & Space(24) & "MARZO" & Space(23) & "26", d1.Rows(0)("Campo5"))
        Dim d2 As DataTable = Informe().impRecibo2(cod).Tables("Detalle")
        Assert.Equal("5 DE MARZO DE 2026", d2.Rows(0)("Campo5"))
        ' "A cuenta" and "proxima compra" fill the invoice date and number fields.
        Assert.Equal("A cuenta", d2.Rows(0)("Campo14"))
        Assert.Equal("proxima compra", d2.Rows(0)("Campo15"))
        ' The full 40.000 still shows as paid.
        Assert.Equal(40000D, CDec(d2.Rows(0)("Numero7")))
    End Sub

    ' A product of family numero (001 fuel, 002 lubricants) with stock inicial in the branch since 1/11/2026.
    Private Function NuevoProducto(ByVal familia As String, ByVal nombre As String, ByVal inicial As Decimal) As Long
        Dim fam As Long = Nuevo("FAMILIA", "CODFAMILIA")
        ' A new family per product, so families can repeat a number.
        Ejecutar("INSERT INTO FAMILIA (CODFAMILIA, NUMFAMILIA) VALUES (@p0, @p1)", fam, familia)
        Dim iva As Long = Nuevo("IVA", "CODIVA")
        ' 0% VAT, so every product here sells exempt.
        Ejecutar("INSERT INTO IVA (CODIVA, PORCENTAJEIVA, COHEFICIENTE) VALUES (@p0, 0, 1)", iva)
        Dim cod As Long = Nuevo("PRODUCTOS", "CODPRODUCTO")
        Ejecutar("INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODIGOBARRA, DESPRODUCTO, CODFAMILIA, CODIVA, CODMONEDA, COSTOPP, ULTIMOCOSTO) " & _
            "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, 4000, 4100)", cod, emp.Codigo, "790" & cod, nombre, fam, iva, emp.Moneda)
        ' Stock and initial stock both take inicial (@p2 used twice).
        Ejecutar("INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, CANTIDAD, STOCKINICIAL, ULTIMOINVENTARIO) VALUES (@p0, @p1, @p2, @p2, '1/11/2026')", cod, emp.Sucursal, inicial)
        Return cod
    End Function

    ' A wholesale-screen sale at box C1, shift T1 and the given opening: cash, paid in the form cobro
    ' (a cheque of ACME S.A. for che), or on credit when cobro is 0.
    Private Function VentaCaja(ByVal dia As Date, ByVal prod As Long, ByVal cantidad As String, ByVal precio As String, ByVal total As String, _
            ByVal cobro As Long, ByVal apertura As Long) As Long
        Dim lineas As DataTable = Tabla("Cantidad,PrecioVentaBruto,PrecioVentaNeto,PrecioVentaLista,CostoPromedio,UltimoCosto,PorIva,PorDesc,PorcenComi,Exenta,Gravada,CodProducto,CodMonedaProducto")
        lineas.Rows.Add(cantidad, precio, precio, precio, "4.000", "4.100", "0", "0", "0", total, "0", prod, emp.Moneda)
        Dim formas As DataTable = Tabla("LINEA,CODFORCOBRO,CODMONEDA,cotizacion1,cotizacion2,importeformacobro")
        ' LINEA becomes an integer primary key, so each payment line number can appear once.
        formas.Columns("LINEA").DataType = GetType(Integer)
        formas.PrimaryKey = {formas.Columns("LINEA")}
        Dim cuotas As DataTable = Tabla("CUOTA,Importe,VENCIMIENTO")
        Dim cheques As DataTable = Tabla("linea,CODBANCO,CODESTADO,VENCIMIENTO,NUMERO,LIBRADOR")
        ' Cobro 0 gives a credit sale with one instalment due a month later; any other form gets
        ' one payment line for the whole total.
        If cobro = 0 Then cuotas.Rows.Add("1", total, dia.AddMonths(1).ToShortDateString()) Else formas.Rows.Add(1, cobro, emp.Moneda, "1", "1", total)
        If cobro = che Then cheques.Rows.Add(1, banco, estadoCheque, dia.AddDays(10).ToShortDateString(), "000777", "ACME S.A.")
        ' total.Replace turns "150.000" into "150000"; modalidad is "1" for credit and "0"
        ' otherwise; apertura ties the sale to the box opening.
        Return venta.Insertar_Mayorista(emp.Moneda, emp.Usuario, emp.Codigo, CInt(emp.Sucursal), "001", cliente, CInt(comprobante), "", "", dia, _
            "1", "1", total.Replace(".", ""), "0", "0", "0", "0", CInt(vendedor), 0, "1", lineas, cuotas, If(cobro = 0, "1", "0"), "", Ip, caja, "0", _
            formas, cheques, Tabla("linea"), Tabla("linea"), New DataTable, turno, "0", "0", apertura, "001", "002", "", 0, 0, 0, "0")
    End Function

    Private Sub CierreMedidor(ByVal dia As Date, ByVal medidor As Long, ByVal lectura As String)
        Dim saldo As DataTable = Tabla("COTIZACION1,COTIZACION2,CODMONEDA,CANTIDAD,PURGA,CODMEDIDOR")
        ' Reading lectura for medidor, rate 1 and no purge.
        saldo.Rows.Add("1", "1", emp.Moneda, lectura, "0", medidor)
        Assert.True(New SentCierreMedidor.CierreMedidor().RealizarCierre(caja, emp.Cobrador, emp.Usuario, emp.Codigo, dia.ToShortDateString(), saldo, emp.Sucursal, turno))
    End Sub

    ' A fuel-station day at box C1, shift T1: pump M1 (diesel, 1.000 l in stock) read 1.000 at the
    ' day before's closing and 1.100 now; 30 l sold cash (5 of them returned) and 20 l on credit at
    ' 5.000; 2 cans of oil paid by cheque, the last 10 l of petrol and 3 soft drinks in cash; a
    ' 15.000 expense; 150.000 cash counted at the closing. The count for that day.
    ' With sinLectura, a second pump (for the petrol) has no reading at that closing.
    Private Function Arqueo(ByVal dia As Date, Optional ByVal sinLectura As Boolean = False) As DataSet
        ' Diesel starts with 1.000 l; petrol with 10 l, all of which is sold below.
        Dim diesel As Long = NuevoProducto("001", "DIESEL", 1000D)
        Dim aceite As Long = NuevoProducto("002", "ACEITE", 50D)
        Dim nafta As Long = NuevoProducto("001", "NAFTA", 10D)
        ' Family "005", neither fuel nor lubricant.
        Dim gaseosa As Long = NuevoProducto("005", "GASEOSA", 24D)
        Dim medidor As Long = Nuevo("MEDIDORES", "CODMEDIDOR")
        ' MEDIDORES holds the pump as it is now; MEDIDORESDETALLE holds the name valid from the
        ' start of the year, which past days use.
        Ejecutar("INSERT INTO MEDIDORES (CODMEDIDOR, NUMMEDIDOR, DESMEDIDOR, CODPRODUCTO, ACTIVO) VALUES (@p0, 'M1', 'PICO ACTUAL', @p1, 1)", medidor, diesel)
        Ejecutar("INSERT INTO MEDIDORESDETALLE (CODMEDIDOR, NUMMEDIDOR, DESMEDIDOR, CODPRODUCTO, FECHADESDE) VALUES (@p0, 'M1', 'PICO 2026', @p1, '1/1/2026')", medidor, diesel)
        Dim apertura As Long = Nuevo("CAJAAPERTURA", "NUMAPERTURA")
        ' The box opening that every sale, return and closing of the day points to.
        Ejecutar("INSERT INTO CAJAAPERTURA (NUMAPERTURA, NUMCAJA, CODEMPRESA, CODTURNO, FECAPERTURA) VALUES (@p0, @p1, @p2, @p3, @p4)", apertura, caja, emp.Codigo, turno, dia)
        ' The previous day's closing records 1.000, the opening reading.
        CierreMedidor(dia.AddDays(-1), medidor, "1.000")
        ' 30 x 5.000 = 150.000 cash; its key is kept for the return.
        Dim vendida As Long = VentaCaja(dia, diesel, "30", "5.000", "150.000", efe, apertura)
        Assert.NotEqual(0L, vendida)
        ' 20 l on credit: 100.000.
        Assert.NotEqual(0L, VentaCaja(dia, diesel, "20", "5.000", "100.000", 0, apertura))
        ' 2 x 20.000 = 40.000 paid by cheque.
        Assert.NotEqual(0L, VentaCaja(dia, aceite, "2", "20.000", "40.000", che, apertura))
        ' 10 x 6.000 = 60.000, the last of the petrol.
        Assert.NotEqual(0L, VentaCaja(dia, nafta, "10", "6.000", "60.000", efe, apertura))
        ' 3 x 5.000 = 15.000.
        Assert.NotEqual(0L, VentaCaja(dia, gaseosa, "3", "5.000", "15.000", efe, apertura))
        ' 5 l of the cash diesel come back (no class of the project records returns).
        Dim devolucion As Long = Nuevo("DEVOLUCION", "CODDEVOLUCION")
        ' 5 x 5.000 = 25.000 back, against the cash sale.
        Ejecutar("INSERT INTO DEVOLUCION (CODDEVOLUCION, CODEMPRESA, CODSUCURSAL, FECHADEVOLUCION, CODVENTA, COTIZACION1, ESTADO, TOTALDEVOLUCION, NUMCAJA, CODTURNO, NUMAPERTURA) " & _
            "VALUES (@p0, @p1, @p2, @p3, @p4, 1, 0, 25000, @p5, @p6, @p7)", devolucion, emp.Codigo, emp.Sucursal, dia, vendida, caja, turno, apertura)
        Ejecutar("INSERT INTO DEVOLUCIONDETALLE (CODDEVOLUCION, CODPRODUCTO, CANTIDADDEVUELTA, PRECIOBRUTO, IMPORTELINEA) VALUES (@p0, @p1, 5, 5000, 25000)", devolucion, diesel)
        Dim tipoEgreso As Long = Nuevo("TIPOEGRESO", "CODTIPOEGRESO")
        Ejecutar("INSERT INTO TIPOEGRESO (CODTIPOEGRESO, CODEMPRESA, NUMTIPOEGRESO, DESTIPOEGRESO) VALUES (@p0, @p1, 'G1', 'LIMPIEZA')", tipoEgreso, emp.Codigo)
        ' A 15.000 cash expense.
        Assert.True(New SentEgresos.Egresos().Insertar(tipoEgreso, 0, 0, caja, "15000", emp.Moneda, "1", "1", dia.ToShortDateString(), "BALDES", emp.Usuario, emp.Codigo, efe, turno))
        ' 1.100 - 1.000 = 100 l through the pump.
        CierreMedidor(dia, medidor, "1.100")
        If sinLectura Then
            Dim pico As Long = Nuevo("MEDIDORES", "CODMEDIDOR")
            Ejecutar("INSERT INTO MEDIDORES (CODMEDIDOR, NUMMEDIDOR, DESMEDIDOR, CODPRODUCTO, ACTIVO) VALUES (@p0, 'M2', 'PICO NAFTA', @p1, 1)", pico, nafta)
            Ejecutar("INSERT INTO MEDIDORESDETALLE (CODMEDIDOR, NUMMEDIDOR, DESMEDIDOR, CODPRODUCTO, FECHADESDE) VALUES (@p0, 'M2', 'PICO NAFTA', @p1, '1/1/2026')", pico, nafta)
            ' The second pump's reading row joins the box's latest meter closing with SALDOCIERRE
            ' NULL.
            Ejecutar("INSERT INTO CAJASALDOMEDIDOR (NUMCIERRE, CODMEDIDOR, CODMONEDA, COTIZACION1, COTIZACION2, SALDOINICIAL, SALDOCIERRE, CANTIDADPURGA) " & _
                "SELECT MAX(NUMCIERRE), @p0, @p1, 1, 1, 0, NULL, 0 FROM CAJACIERREMEDIDOR WHERE NUMCAJA = @p2", pico, emp.Moneda, caja)
        End If
        Dim saldo As DataTable = Tabla("CodForCobro,CodMoneda,Cotizacion1,Cotizacion2,Importe")
        saldo.Rows.Add(efe, emp.Moneda, "1", "1", "150.000")
        ' Closes the box with 150.000 counted cash, after the meter closing.
        Assert.True(New SentCierreCaja.CierreCaja().RealizarCierre(caja, emp.Cobrador, emp.Usuario, emp.Codigo, dia.ToShortDateString(), saldo, emp.Sucursal, turno, apertura))

        Dim d As String = dia.ToShortDateString()
        Dim ap As String = " AND V.NUMAPERTURA = " & apertura
        ' Each condition pins its part of the count to this box, opening or shift.
        Return Informe().infArqueoCaja("C1", "C1", d, d, emp.Moneda, "GUARANIES", "1", 0, 0, " AND CI.NUMAPERTURA = " & apertura, _
            " AND CE.NUMCAJA = " & caja & " AND CE.FECHAMOVIMIENTO = '" & d & "'", "", "", " AND CE.NUMCAJA = " & caja, "", "", ap, ap, "1", _
            " AND CCI.CODTURNO = " & turno, ap, "True", "", " AND C.NUMCAJA = " & caja, " AND I.NUMAPERTURA = " & apertura, CStr(apertura), "", _
            " AND I.NUMAPERTURA = " & apertura, "", "MAÑANA", "MAÑANA")
    End Function

    <Fact>
    Public Sub InfArqueoCaja_DiaPasado_SurtidoresProductosGastosSaldoYTotales()
        Dim ds As DataSet = Arqueo(fecha)
        Dim t As DataTable = ds.Tables("Detalle")
        ' The pump as it was on that day (MEDIDORESDETALLE): closing and opening reading, price.
        Dim surtidor As DataRow = Una(t, "Campo3 = '0'")
        ' Past day: the name from MEDIDORESDETALLE.
        Assert.Equal("M1-PICO 2026", surtidor("Campo1"))
        Assert.Equal("C1", surtidor("Campo2"))
        Assert.Equal(Dia, surtidor("Campo6"))
        Assert.Equal(1100D, CDec(surtidor("Numero1")))
        Assert.Equal(1000D, CDec(surtidor("Numero2")))
        Assert.Equal(5000D, CDec(surtidor("Numero3")))
        Assert.Equal(0D, CDec(surtidor("Numero10")))
        ' 30 l sold cash less 5 returned gives 25; Numero21 holds the 30.
        Assert.Equal(25D, CDec(surtidor("Numero20")))
        Assert.Equal(30D, CDec(surtidor("Numero21")))
        Dim devuelto As DataRow = Una(t, "Campo3 = '1'")
        Assert.Equal("DIESEL", devuelto("Campo1"))
        ' 5 l returned for 25.000, at 5.000.
        Assert.Equal(5D, CDec(devuelto("Numero1")))
        Assert.Equal(25000D, CDec(devuelto("Numero2")))
        Assert.Equal(5000D, CDec(devuelto("Numero3")))
        ' Fuel in stock: 100 l through the pump, 20 of them on credit; petrol sold out is left out.
        Dim diesel As DataRow = Una(t, "Campo3 = '2'")
        Assert.Equal("DIESEL", diesel("Campo1"))
        ' 20 l on credit and 100 - 20 = 80 l for cash.
        Assert.Equal(20D, CDec(diesel("Numero1")))
        Assert.Equal(80D, CDec(diesel("Numero2")))
        Assert.Equal(5000D, CDec(diesel("Numero3")))
        ' 20 x 5.000 = 100.000 on credit; Numero6 is 80 x 5.000 = 400.000, and Numero5 the last
        ' cost.
        Assert.Equal(100000D, CDec(diesel("Numero4")))
        Assert.Equal(4100D, CDec(diesel("Numero5")))
        Assert.Equal(400000D, CDec(diesel("Numero6")))
        ' The 150.000 cash sale of diesel.
        Assert.Equal(150000D, CDec(diesel("Numero28")))
        Dim aceite As DataRow = Una(t, "Campo3 = '4'")
        Assert.Equal("ACEITE", aceite("Campo1"))
        Assert.Equal(2D, CDec(aceite("Numero2")))
        Assert.Equal(20000D, CDec(aceite("Numero3")))
        ' 2 x 20.000 = 40.000.
        Assert.Equal(40000D, CDec(aceite("Numero6")))
        Dim otro As DataRow = Una(t, "Campo3 = '8'")
        Assert.Equal("GASEOSA", otro("Campo1"))
        Assert.Equal(3D, CDec(otro("Numero2")))
        ' 3 x 5.000 = 15.000.
        Assert.Equal(15000D, CDec(otro("Numero6")))
        Dim gasto As DataRow = Una(t, "Campo3 = '5'")
        Assert.Equal("LIMPIEZA", gasto("Campo5"))
        Assert.Equal("BALDES", gasto("Campo7"))
        Assert.Equal(15000D, CDec(gasto("Numero7")))
        Dim cheque As DataRow = Una(t, "Campo3 = '6'")
        Assert.Equal("ACME S.A.", cheque("Campo1"))
        Assert.Equal("000777", cheque("Campo2"))
        Assert.Equal("BANCO UNO", cheque("Campo4"))
        ' The cheque received for the oil.
        Assert.Equal(40000D, CDec(cheque("Numero8")))
        Dim saldo As DataRow = Una(t, "Campo3 = '7'")
        Assert.Equal("EFECTIVO", saldo("Campo1"))
        ' 150.000 counted cash at the closing.
        Assert.Equal(150000D, CDec(saldo("Numero12")))
        ' Totals: credit sales, sales paid in cash (diesel, petrol, drinks), expenses and returns.
        Assert.Equal(100000D, CDec(Una(t, "Campo3 IS NULL AND Numero11 <> 0")("Numero11")))
        ' Cash sales: 150.000 + 60.000 + 15.000 = 225.000.
        Assert.Equal(225000D, CDec(Una(t, "Campo3 IS NULL AND Numero13 <> 0")("Numero13")))
        Assert.Equal(15000D, CDec(Una(t, "Campo3 IS NULL AND Numero14 <> 0")("Numero14")))
        Assert.Equal(25000D, CDec(Una(t, "Campo3 IS NULL AND Numero16 <> 0")("Numero16")))
        ' Eight item rows (pump, return, diesel, oil, drink, expense, cheque, balance) and four
        ' total rows.
        Assert.Equal(12, t.Rows.Count)
        ' Meter litres not accounted for by credit and returns, at the pump price: (100 - 25) x 5.000.
        Dim cab As DataRow = ds.Tables("Cabecera").Rows(0)
        Assert.Equal(375000D, CDec(cab("Numero5")))
        ' Expenses 15.000; counted cash 150.000 in Numero6 and Numero17.
        Assert.Equal(15000D, CDec(cab("Numero1")))
        Assert.Equal(150000D, CDec(cab("Numero6")))
        Assert.Equal(150000D, CDec(cab("Numero17")))
        Assert.Equal("MAÑANA", cab("Campo8"))
        Assert.Equal("1", cab("Campo11"))
    End Sub

    ' A pump with no reading is left out of the count; the rest of it comes out whole.
    <Fact>
    Public Sub InfArqueoCaja_PicoSinLectura()
        ' The extra pump has a NULL closing reading.
        Dim ds As DataSet = Arqueo(fecha, sinLectura:=True)
        Assert.Equal("M1-PICO 2026", Una(ds.Tables("Detalle"), "Campo3 = '0'")("Campo1"))
        ' Still twelve rows: the second pump adds none.
        Assert.Equal(12, ds.Tables("Detalle").Rows.Count)
        ' The pump amount is unchanged.
        Assert.Equal(375000D, CDec(ds.Tables("Cabecera").Rows(0)("Numero5")))
    End Sub

    ' On the day itself the pumps come from MEDIDORES (the other branch of the batch).
    <Fact>
    Public Sub InfArqueoCaja_Hoy_SurtidoresActuales()
        ' Today the pump's current name from MEDIDORES comes out, with the same readings.
        Dim surtidor As DataRow = Una(Arqueo(Date.Today).Tables("Detalle"), "Campo3 = '0'")
        Assert.Equal("M1-PICO ACTUAL", surtidor("Campo1"))
        Assert.Equal(1100D, CDec(surtidor("Numero1")))
        Assert.Equal(1000D, CDec(surtidor("Numero2")))
    End Sub
End Class
