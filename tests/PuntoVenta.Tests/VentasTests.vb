Public Class VentasTests
    Private ReadOnly emp As New Empresa
    Private ReadOnly venta As New SentVentas.Ventas
    Private ReadOnly cliente, comprobante, vendedor, iva, descuento As Long
    Private ReadOnly prodA, prodB As Long
    Private Const Ip As String = "PC1"
    Private ReadOnly fecha As New Date(2026, 11, 10)

    ' Master rows of a sale: client, document type with its stamp at terminal PC1 (last number 41),
    ' seller, VAT rate, discount and two products (A has stock 10 in the branch, B none).
    Sub New()
        cliente = NuevoCliente("PEREZ")
        comprobante = Nuevo("TIPOCOMPROBANTE", "CODCOMPROBANTE")
        Ejecutar("INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, CODEMPRESA, NUMTIPOCOMPRO, DESCOMPROBANTE, NCREDITO) VALUES (@p0, @p1, 'FAC', 'FACTURA', 0)", comprobante, emp.Codigo)
        Ejecutar("INSERT INTO DETPC (CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, IP, NROTIMBRADO, ULTIMO) VALUES (@p0, @p1, @p2, @p3, '12345678', 41)", emp.Codigo, emp.Sucursal, comprobante, Ip)
        vendedor = Nuevo("VENDEDOR", "CODVENDEDOR")
        Ejecutar("INSERT INTO VENDEDOR (CODVENDEDOR, NUMVENDEDOR, DESVENDEDOR) VALUES (@p0, 'V1', 'GOMEZ')", vendedor)
        iva = Nuevo("IVA", "CODIVA")
        Ejecutar("INSERT INTO IVA (CODIVA, PORCENTAJEIVA, COHEFICIENTE) VALUES (@p0, 10, 11)", iva)
        descuento = Nuevo("DESCUENTOPRODUCTO", "CODDESCUENTO")
        Ejecutar("INSERT INTO DESCUENTOPRODUCTO (CODDESCUENTO, PORCENTAJEDESCUENTO) VALUES (@p0, 5)", descuento)
        prodA = NuevoProducto("A", 8000D)
        prodB = NuevoProducto("B", 3000D)
        Ejecutar("INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, CANTIDAD) VALUES (@p0, @p1, 10)", prodA, emp.Sucursal)
    End Sub

    Private Function NuevoCliente(ByVal apellido As String) As Long
        Dim cod As Long = Nuevo("CLIENTES", "CODCLIENTE")
        Ejecutar("INSERT INTO CLIENTES (CODCLIENTE, CODEMPRESA, NUMCLIENTE, APELLIDO, NOMBRE, CLIENTEEXENTO) VALUES (@p0, @p1, @p2, @p3, 'JUAN', 0)", _
            cod, emp.Codigo, "C" & cod, apellido)
        Return cod
    End Function

    Private Function NuevoProducto(ByVal nombre As String, ByVal costo As Decimal) As Long
        Dim cod As Long = Nuevo("PRODUCTOS", "CODPRODUCTO")
        Ejecutar("INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODIGOBARRA, DESPRODUCTO, CODIVA, CODMONEDA, CODDESCUENTO, COSTOANTERIOR, COSTOPP, ULTIMOCOSTO) " & _
            "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p7, @p8)", cod, emp.Codigo, "779" & cod & " ", "PRODUCTO " & nombre, iva, emp.Moneda, descuento, costo, costo + 100D)
        Return cod
    End Function

    ' The first row a query gives.
    Private Shared Function Fila(ByVal sql As String, ByVal ParamArray valores() As Object) As DataRow
        Dim ser As New BD.ABD
        Dim cnn As SqlClient.SqlConnection = ser.Abrir()
        Try
            Dim cmd As New SqlClient.SqlCommand(sql, cnn)
            For i As Integer = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, valores(i))
            Next
            Dim dt As New DataTable
            dt.Load(cmd.ExecuteReader())
            Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0))
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

    Private Shared Function Tabla(ByVal ParamArray columnas() As String) As DataTable
        Dim dt As New DataTable
        For Each c As String In columnas
            dt.Columns.Add(c)
        Next
        Return dt
    End Function

    ' A counter sale as the POS screen records it: 2 x A at 12.500 and 1,5 x B at 4.000, cash 31.000.
    Private Function VentaContado() As Long
        Dim detalles As DataTable = Tabla("CODIGO", "Cantidad_AFacturar", "Precio", "Cantidad")
        detalles.Rows.Add("779" & prodA, "2", "12.500", "2")
        detalles.Rows.Add("779" & prodB, "1,5", "4.000", "1,5")
        Return venta.Insertar(emp.Moneda, emp.Usuario, emp.Codigo, CInt(emp.Sucursal), "001", cliente, CInt(comprobante), "", "", fecha, _
            "1", "1", "31000", "0", "0", "0", "0", CInt(vendedor), 0, "1", detalles, New DataTable, "0", "", Ip, 7, "0", _
            New DataTable, New DataTable, New DataTable, New DataTable, New DataTable, 3, "0", "0", 9, "001", "002", "", "1", "0", "0", "0")
    End Function

    <Fact>
    Public Sub Insertar_GuardaVentaLineasStockCobroYAuditoria()
        Dim cod As Long = VentaContado()
        Assert.NotEqual(0L, cod)
        Dim v As DataRow = Fila("SELECT * FROM VENTAS WHERE CODVENTA = @p0", cod)
        Assert.Equal("0010020000042", v("NUMVENTA"))
        Assert.Equal("42", v("NUMVENTATIMBRADO"))
        Assert.Equal("12345678", v("NROTIMBRADO"))
        Assert.Equal(fecha, CDate(v("FECHAVENTA")))
        Assert.Equal(31000D, CDec(v("TOTALEXENTA")))
        Assert.Equal(3, CInt(v("TIPOVENTA")))
        Assert.Equal(CDec(cliente), CDec(v("CODCLIENTE")))
        Assert.True(IsDBNull(v("CODCLIENTEFACTURA")))
        Assert.Equal(42D, CDec(Ejecutar("SELECT ULTIMO FROM DETPC WHERE CODEMPRESA = @p0", emp.Codigo)))
        Dim lineas As DataTable = venta.DsRecorrerDetalle(cod)
        Assert.Equal(2, lineas.Rows.Count)
        Assert.Equal(CDec(prodA), CDec(lineas.Rows(0)("CODPRODUCTO")))
        Assert.Equal(2D, CDec(lineas.Rows(0)("CANTIDAD")))
        Assert.Equal(25000D, CDec(lineas.Rows(0)("IMPORTELINEA")))
        Assert.Equal(8000D, CDec(lineas.Rows(0)("COSTOPROMEDIO")))
        Assert.Equal(8100D, CDec(lineas.Rows(0)("COSTOULTIMO")))
        Assert.Equal(1.5D, CDec(lineas.Rows(1)("CANTIDAD")))
        Assert.Equal(6000D, CDec(lineas.Rows(1)("IMPORTELINEA")))
        Assert.Equal("PRODUCTO B", lineas.Rows(1)("DESPRODUCTO"))

        Assert.Equal(8D, venta.ProductoSucursal(prodA, emp.Sucursal))
        Assert.Equal(-1.5D, venta.ProductoSucursal(prodB, emp.Sucursal))

        Dim ingreso As Long = CLng(Ejecutar("SELECT CODINGRESO FROM CAJAFACTURASCOBRADAS WHERE CODVENTA = @p0", cod))
        Dim ci As DataRow = Fila("SELECT * FROM CAJAINGRESOS WHERE CODINGRESO = @p0", ingreso)
        Assert.Equal(7D, CDec(ci("NUMCAJA")))
        Assert.Equal(fecha, CDate(ci("FECINGRESO")))
        Dim fc As DataRow = Fila("SELECT * FROM CAJAFORMACOBRO WHERE CODINGRESO = @p0", ingreso)
        Assert.Equal(31000D, CDec(fc("IMPORTE")))
        Assert.Equal(1D, CDec(fc("CODFORCOBRO")))
        Dim au As DataRow = Fila("SELECT * FROM AUDITORIAMOVIMIENTO WHERE CODEMPRESA = @p0 AND INSERTAR = 1", emp.Codigo)
        Assert.Equal("0010020000042", au("NUMERO"))
        Assert.Equal("CLIENTE : PEREZ JUAN", au("OBSERVACION"))
        Assert.Equal("2", au("CANTIDAD"))
    End Sub

    <Fact>
    Public Sub Insertar_NumerosSeguidos_SaltandoElQueYaEstaUsado()
        Dim usado As Long = Nuevo("VENTAS", "CODVENTA")
        Ejecutar("INSERT INTO VENTAS (CODVENTA, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMVENTA, NROTIMBRADO, ESTADO) VALUES (@p0, @p1, @p2, @p3, '0010020000043', '12345678', 0)", _
            usado, emp.Codigo, emp.Sucursal, comprobante)
        Dim a As Long = VentaContado()
        Dim b As Long = VentaContado()
        Assert.Equal(a + 1, b)
        Assert.Equal("0010020000042", Ejecutar("SELECT NUMVENTA FROM VENTAS WHERE CODVENTA = @p0", a))
        Assert.Equal("0010020000044", Ejecutar("SELECT NUMVENTA FROM VENTAS WHERE CODVENTA = @p0", b))
        Assert.Equal(44D, CDec(Ejecutar("SELECT ULTIMO FROM DETPC WHERE CODEMPRESA = @p0", emp.Codigo)))
        Assert.Equal(6D, venta.ProductoSucursal(prodA, emp.Sucursal))
    End Sub

    <Fact>
    Public Sub Insertar_SinTimbrado_AvisaYNoGuardaNada()
        Ejecutar("UPDATE DETPC SET NROTIMBRADO = '' WHERE CODEMPRESA = @p0", emp.Codigo)
        Dim antes As Integer = Mensajes
        Assert.Equal(0L, VentaContado())
        Assert.True(Mensajes > antes)
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM VENTAS WHERE CODEMPRESA = @p0", emp.Codigo)))
        Assert.Equal(41D, CDec(Ejecutar("SELECT ULTIMO FROM DETPC WHERE CODEMPRESA = @p0", emp.Codigo)))
        Assert.Equal(10D, venta.ProductoSucursal(prodA, emp.Sucursal))
    End Sub
End Class
