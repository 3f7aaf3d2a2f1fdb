''' <summary>
''' Tests SentEgresos.Egresos, the till's outgoings, against a company, till, outgo type and cash
''' form that each test instance creates for itself. Registrar saves one 150000 outgo and returns
''' the company's highest CODEGRESO as its code, and Auditorias counts the 'Caja - Egreso' audit
''' rows for a code and action. The tests cover an outgo with and without a purchase instalment,
''' what Modificar changes and keeps, Eliminar unlinking payments, a non-numeric amount, two tills
''' saving at once, and the quote reader.
''' </summary>
Public Class EgresosTests
    Private ReadOnly emp As New Empresa
    Private ReadOnly egresos As New SentEgresos.Egresos
    Private ReadOnly caja As Long = NuevaCaja(emp, "E1")
    Private ReadOnly luz As Long = NuevoTipoEgreso(emp, "E1", "PAGO LUZ", 1, 0)
    Private ReadOnly efectivo As Long = NuevaFormaCobro(emp, "EFECTIVO")

    Private Function Registrar(ByVal codCompra As Long, ByVal cuota As Integer) As Long
        Assert.True(egresos.Insertar(luz, cuota, codCompra, caja, "150000", emp.Moneda, "1", "1", "10/11/2026", "FACTURA ANDE", _
            emp.Usuario, emp.Codigo, efectivo, 1))
        ' The highest code is the one just saved, because only this test's company is counted.
        Return CLng(Ejecutar("SELECT MAX(CODEGRESO) FROM CAJAEGRESOS WHERE CODEMPRESA = @p0", emp.Codigo))
    End Function

    Private Function Auditorias(ByVal cod As Long, ByVal flag As String) As Integer
        ' flag is a column name pasted into the SQL: INSERTAR, MODIFICAR or ELIMINAR.
        Return CInt(Ejecutar("SELECT COUNT(*) FROM AUDITORIAMOVIMIENTO WHERE FORMULARIO = 'Caja - Egreso' AND NUMERO = @p0 AND " & flag & " = 1 AND CODEMPRESA = @p1", CStr(cod), emp.Codigo))
    End Function

    <Fact>
    Public Sub Insertar_GuardaElEgresoSinCompraYSuAuditoria()
        ' A purchase code and instalment of 0 are stored as NULL and read back as 0 and "".
        Dim cod As Long = Registrar(0, 0)
        Dim fila As DataRow = egresos.DsRecorrerDescripcion(cod, emp.Codigo).Tables(0).Rows(0)
        Assert.Equal("PAGO LUZ", fila("DESTIPOEGRESO"))
        Assert.Equal(150000D, CDec(fila("IMPORTE")))
        Assert.Equal("10/11/2026", fila("FECHAMOVIMIENTO"))
        Assert.Equal("FACTURA ANDE", fila("OBSERVACION"))
        Assert.Equal("EFECTIVO", fila("DESFORCOBRO"))
        Assert.Equal(0D, CDec(fila("CODCOMPRA")))
        Assert.Equal("", fila("NUMEROCUOTA"))
        Assert.Equal(1, CInt(Ejecutar("SELECT COUNT(*) FROM CAJAEGRESOS WHERE CODEGRESO = @p0 AND CODCOMPRA IS NULL AND NUMEROCUOTA IS NULL AND CODTURNO = 1", cod)))
        Assert.Equal(1, Auditorias(cod, "INSERTAR"))
        ' The audit's COMPROBANTE is "Concepto: " followed by the outgo type's description.
        Assert.Equal("Concepto: PAGO LUZ", Ejecutar("SELECT COMPROBANTE FROM AUDITORIAMOVIMIENTO WHERE FORMULARIO = 'Caja - Egreso' AND NUMERO = @p0", CStr(cod)))
    End Sub

    <Fact>
    Public Sub Insertar_DeUnaCuotaDeCompra_MuestraLaCompraYSuComprobante()
        Dim tipo As Long = NuevoComprobante(emp, "FCC", "0")
        Dim compra As Long = Nuevo("COMPRAS", "CODCOMPRA")
        Ejecutar("INSERT INTO COMPRAS (CODCOMPRA, CODEMPRESA, CODCOMPROBANTE, NUMCOMPRA) VALUES (@p0, @p1, @p2, '001-001-0000045')", compra, emp.Codigo, tipo)
        ' Instalment 2 of a purchase brings the purchase number and its voucher type into the
        ' read.
        Dim fila As DataRow = egresos.DsRecorrerDescripcion(Registrar(compra, 2), emp.Codigo).Tables(0).Rows(0)
        Assert.Equal(CDec(compra), CDec(fila("CODCOMPRA")))
        Assert.Equal("2", fila("NUMEROCUOTA"))
        Assert.Equal("001-001-0000045", fila("NUMCOMPRA"))
        Assert.Equal("FCC", fila("NUMTIPOCOMPRO"))
        Assert.Equal("TIPO FCC", fila("DESCOMPROBANTE"))
    End Sub

    <Fact>
    Public Sub Modificar_CambiaConceptoImporteFechaYTurno_NoLaMoneda()
        Dim cod As Long = Registrar(0, 0)
        Dim agua As Long = NuevoTipoEgreso(emp, "E2", "PAGO AGUA", 1, 0)
        ' Another currency and quotes 7000/7100 are passed, but the currency and COTIZACION1 are
        ' kept; turn 2 moves the outgo from the turn-1 listing to the turn-2 listing.
        Assert.True(egresos.Modificar(cod, agua, caja, "175000", "12/11/2026", "CORREGIDO", emp.Usuario, emp.Codigo, emp.Moneda + 1, "7000", "7100", efectivo, 2))
        Dim fila As DataRow = egresos.DsRecorrerDescripcion(cod, emp.Codigo).Tables(0).Rows(0)
        Assert.Equal("PAGO AGUA", fila("DESTIPOEGRESO"))
        Assert.Equal(175000D, CDec(fila("IMPORTE")))
        Assert.Equal("12/11/2026", fila("FECHAMOVIMIENTO"))
        Assert.Equal("CORREGIDO", fila("OBSERVACION"))
        Assert.Equal(CDec(emp.Moneda), CDec(fila("CODMONEDA")))
        Assert.Equal(1D, CDec(fila("COTIZACION1")))
        Assert.Equal(0, egresos.DsRecorrerCodigo(caja, emp.Codigo, 1).Tables(0).Rows.Count)
        Assert.Equal(CDec(cod), CDec(egresos.DsRecorrerCodigo(caja, emp.Codigo, 2).Tables(0).Rows(0)("CODEGRESO")))
        Assert.Equal(1, Auditorias(cod, "MODIFICAR"))
    End Sub

    <Fact>
    Public Sub Eliminar_DesligaPagosYBorraSoloEseEgreso()
        Dim cod As Long = Registrar(0, 0)
        Dim otro As Long = Registrar(0, 0)
        ' Rows in COMPRASFORMAPAGO and PAGANZAS that point at the outgo must be removed by
        ' Eliminar, while the second outgo stays.
        Ejecutar("INSERT INTO COMPRASFORMAPAGO (CODEGRESO) VALUES (@p0)", cod)
        Ejecutar("INSERT INTO PAGANZAS (CODEGRESO) VALUES (@p0)", cod)
        Assert.True(egresos.Eliminar(cod, caja, luz, "150000", emp.Moneda, "1", "1", "10/11/2026", "FACTURA ANDE", emp.Usuario, emp.Codigo))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM COMPRASFORMAPAGO WHERE CODEGRESO = @p0", cod)))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM PAGANZAS WHERE CODEGRESO = @p0", cod)))
        Dim filas As DataRowCollection = egresos.DsRecorrerCodigo(caja, emp.Codigo, 1).Tables(0).Rows
        Assert.Equal(1, filas.Count)
        Assert.Equal(CDec(otro), CDec(filas(0)("CODEGRESO")))
        Assert.Equal(1, Auditorias(cod, "ELIMINAR"))
    End Sub

    <Fact>
    Public Sub Insertar_ConImporteQueNoEsNumero_AvisaYNoGuardaNada()
        Dim antes As Integer = Mensajes
        ' "mil" is not a number: Insertar shows a message and returns False, leaving no outgo and
        ' no audit row.
        Assert.False(egresos.Insertar(luz, 0, 0, caja, "mil", emp.Moneda, "1", "1", "10/11/2026", "", emp.Usuario, emp.Codigo, efectivo, 1))
        Assert.True(Mensajes > antes)
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM CAJAEGRESOS WHERE CODEMPRESA = @p0", emp.Codigo)))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM AUDITORIAMOVIMIENTO WHERE CODEMPRESA = @p0", emp.Codigo)))
    End Sub

    <Fact>
    Public Sub Insertar_DosCajasALaVez_CadaEgresoConSuCodigo()
        ' Another transaction holds this code uncommitted for a second, so Insertar must wait and
        ' then take the next code.
        Dim otro As Long = Nuevo("CAJAEGRESOS", "CODEGRESO")
        MientrasOtraCajaGuarda(Sub() Assert.True(egresos.Insertar(luz, 0, 0, caja, "150000", emp.Moneda, "1", "1", "10/11/2026", "", emp.Usuario, emp.Codigo, efectivo, 1)), _
            "INSERT INTO CAJAEGRESOS (CODEGRESO, CODEMPRESA) VALUES (@p0, @p1)", otro, emp.Codigo)
        Assert.Equal(otro + 1, CLng(Ejecutar("SELECT CODEGRESO FROM CAJAEGRESOS WHERE NUMCAJA = @p0", caja)))
    End Sub

    <Fact>
    Public Sub RecorrerCotizacion_NoDejaLaConexionAbierta()
        Assert.InRange(ConexionesDejadas(Sub() LeerCotizacion(egresos.RecorrerCotizacion(CInt(emp.Codigo)))), 0, 2)
    End Sub

    <Fact>
    Public Sub RecorrerCotizacion_DaLaUltimaDeCadaMoneda()
        Cotizaciones(emp)
        Assert.Equal({"GUARANIES 7200 7300 09/11/2026"}, LeerCotizacion(egresos.RecorrerCotizacion(CInt(emp.Codigo))))
    End Sub
End Class
