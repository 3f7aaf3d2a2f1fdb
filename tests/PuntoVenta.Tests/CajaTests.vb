''' <summary>
''' Checks SentCaja.Caja against the database. Each test creates its registers with NuevaCaja under
''' the Empresa held in emp and calls one operation. It then reads the result back, either through
''' the class's own queries (DsRecorrerDescripcion, DsRecorrerCodigo, ExisteCierre) or through
''' direct SQL run by Ejecutar, including the audit rows in AUDITORIATABLA and AUDITORIAMOVIMIENTO.
''' As usual in xUnit, every test gets a new instance, and so a new emp and a new caja.
''' </summary>
Public Class CajaTests
    Private ReadOnly emp As New Empresa
    Private ReadOnly caja As New SentCaja.Caja

    <Fact>
    Public Sub Insertar_GuardaLaCajaYSuAuditoria()
        Dim num As Long = NuevaCaja(emp, "C1")
        Dim ds As DataSet = caja.DsRecorrerDescripcion(num, emp.Codigo)
        ' DsRecorrerDescripcion returns the branch and the collector as joined descriptions rather
        ' than codes, and CODPLANCUENTA comes back as the Decimal 0 for a register made by
        ' NuevaCaja.
        Assert.Equal("CENTRAL " & emp.Sucursal, ds.Tables(0).Rows(0)("DESSUCURSAL"))
        Assert.Equal("COBRADOR " & emp.Cobrador, ds.Tables(0).Rows(0)("DESCOBRADOR"))
        Assert.Equal(0D, ds.Tables(0).Rows(0)("CODPLANCUENTA"))
        ' Exactly one audit row with INSERTAR = 1 must exist for code C1, so Insertar writes its
        ' audit once.
        Assert.Equal(1, CInt(Ejecutar("SELECT COUNT(*) FROM AUDITORIATABLA WHERE FORMULARIO = 'Caja' AND CODIGO = 'C1' AND INSERTAR = 1 AND CODEMPRESA = @p0", emp.Codigo)))
    End Sub

    <Fact>
    Public Sub Modificar_CambiaCobradorYCuenta()
        Dim num As Long = NuevaCaja(emp, "C2")
        Dim otro As Long = Nuevo("COBRADOR", "CODCOBRADOR")
        Ejecutar("INSERT INTO COBRADOR (CODCOBRADOR, NUMCOBRADOR, DESCOBRADOR, CODEMPRESA) VALUES (@p0, 'X', 'OTRO', @p1)", otro, emp.Codigo)
        Dim cuenta As Long = Nuevo("PLANCUENTAS", "CODPLANCUENTA")
        Ejecutar("INSERT INTO PLANCUENTAS (CODPLANCUENTA, NUMPLANCUENTA, DESPLANCUENTA, CODEMPRESA) VALUES (@p0, '1.1.01', 'CAJA CHICA', @p1)", cuenta, emp.Codigo)
        ' Modificar takes the ledger account as text and the collector as a number; its argument
        ' order differs from that of Eliminar below.
        Assert.True(caja.Modificar(num, emp.Sucursal, CStr(cuenta), otro, emp.Usuario, emp.Codigo))
        Dim fila As DataRow = caja.DsRecorrerDescripcion(num, emp.Codigo).Tables(0).Rows(0)
        Assert.Equal("OTRO", fila("DESCOBRADOR"))
        Assert.Equal("CAJA CHICA", fila("DESPLANCUENTA"))
        Assert.Equal(1, CInt(Ejecutar("SELECT COUNT(*) FROM AUDITORIATABLA WHERE FORMULARIO = 'Caja' AND MODIFICAR = 1 AND CODEMPRESA = @p0", emp.Codigo)))
    End Sub

    <Fact>
    Public Sub Eliminar_BorraLaCaja_YDsRecorrerCodigoListaLasDemas()
        Dim a As Long = NuevaCaja(emp, "C3")
        Dim b As Long = NuevaCaja(emp, "C4")
        ' Eliminar takes its arguments in the order register, branch, company, collector, user.
        Assert.True(caja.Eliminar(a, emp.Sucursal, emp.Codigo, emp.Cobrador, emp.Usuario))
        Dim filas As DataRowCollection = caja.DsRecorrerCodigo(emp.Codigo).Tables(0).Rows
        Assert.Equal(1, filas.Count)
        ' NUMCAJA comes back as a Decimal, so the Long code is compared through CDec; only C4
        ' remains listed.
        Assert.Equal(CDec(b), filas(0)("NUMCAJA"))
    End Sub

    <Fact>
    Public Sub Insertar_ConCuentaQueNoEsNumero_FallaSinDejarNada()
        ' "12abc" cannot be read as an account number, so the call must return False and leave
        ' neither a CAJA row nor an audit row for the company.
        Assert.False(caja.Insertar("C5", emp.Sucursal, "12abc", emp.Cobrador, emp.Usuario, emp.Codigo))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM CAJA WHERE CODEMPRESA = @p0", emp.Codigo)))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM AUDITORIATABLA WHERE CODEMPRESA = @p0", emp.Codigo)))
    End Sub

    <Fact>
    Public Sub ExisteCierre_SoloElDiaDelCierre()
        Dim num As Long = NuevaCaja(emp, "C6")
        Assert.True(New SentCierreCaja.CierreCaja().RealizarCierre(num, emp.Cobrador, emp.Usuario, emp.Codigo, "10/11/2026", Saldos(emp, 1, "150.000"), emp.Sucursal, 1, 0))
        ' The closing is found only for its own date: 10/11 gives True and 11/11 gives False.
        Assert.True(caja.ExisteCierre(num, emp.Codigo, "10/11/2026", 0, 1))
        Assert.False(caja.ExisteCierre(num, emp.Codigo, "11/11/2026", 0, 1))
    End Sub

    <Fact>
    Public Sub AnularComprobante_GuardaLaAnulacionYSuAuditoria()
        Assert.True(New SentTipoComprobante.TipoComprobante().Insertar("FAC", "FACTURA CONTADO", "0", "1", "0", "0", "1", "0", "0", "0", "0", "0", "", emp.Usuario, emp.Codigo, "0", 0))
        Dim tipo As Long = CLng(Ejecutar("SELECT CODCOMPROBANTE FROM TIPOCOMPROBANTE WHERE CODEMPRESA = @p0", emp.Codigo))
        ' The highest CODANULADO across every company is read first, because the new cancellation
        ' is expected to take that number plus one.
        Dim antes As Long = CLng(Ejecutar("SELECT ISNULL(MAX(CODANULADO), 0) FROM COMPROBANTEANULADO"))
        Assert.True(caja.AnularComprobante(emp.Sucursal, tipo, "001-001-0000123", "10/11/2026", 0, emp.Cobrador, 1, emp.Moneda, "1", "7350", emp.Usuario, emp.Codigo))
        ' The date given as "10/11/2026" is stored as 20261110, so it is read day first, and the
        ' text "7350" lands in COTIZACION2.
        Assert.Equal(CDec(antes + 1), Ejecutar("SELECT CODANULADO FROM COMPROBANTEANULADO WHERE CODEMPRESA = @p0 AND CODCOMPROBANTE = @p1 AND NUMCOMPROBANTE = '001-001-0000123' " & _
            "AND FECHACOMPROBANTE = '20261110' AND IMPORTE = 0 AND COTIZACION2 = 7350 AND TIPO = 1 AND FECHAANULADO IS NOT NULL", emp.Codigo, tipo))
        ' The cancellation is audited under the 'Ventas' form with ELIMINAR set. The row names the
        ' branch by its description, the currency by name, and the document type followed by the
        ' fixed cancellation text.
        Assert.Equal("001-001-0000123", Ejecutar("SELECT NUMERO FROM AUDITORIAMOVIMIENTO WHERE FORMULARIO = 'Ventas' AND SUCURSAL = @p0 AND MONEDA = 'GUARANIES' " & _
            "AND COMPROBANTE = 'FACTURA CONTADO ANULACIÓN DE FACTURAS. ' AND FECHA1 = '10/11/2026' AND ELIMINAR = 1 AND CODEMPRESA = @p1", "CENTRAL " & emp.Sucursal, emp.Codigo))
    End Sub
End Class
