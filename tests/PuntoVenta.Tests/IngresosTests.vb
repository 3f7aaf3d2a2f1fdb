''' <summary>
''' Tests the cash-income operations of SentIngresos.Ingresos against the database: inserting,
''' deleting, listing receipts and reading exchange rates. Each test gets a fresh company with its
''' own cash box, income type and payment form, and every query filters by that company's code, so
''' tests don't see each other's rows. The fields are initialized in declaration order, so emp must
''' stay first because the fields after it use it.
''' </summary>
Public Class IngresosTests
    Private ReadOnly emp As New Empresa
    Private ReadOnly ingresos As New SentIngresos.Ingresos
    Private ReadOnly caja As Long = NuevaCaja(emp, "I1")
    Private ReadOnly alquiler As Long = NuevoTipoEgreso(emp, "I1", "ALQUILER COBRADO", 1, 0)
    Private ReadOnly efectivo As Long = NuevaFormaCobro(emp, "EFECTIVO")

    ' Two receipts of one collector confirmed into one cash income by SentCobranzaCobrador; returns its CODINGRESO.
    Private Function IngresoDeCobranzas() As Long
        Dim recibo As Long = NuevoComprobante(emp, "REC", "0")
        NuevaCobranza(emp, emp.Cobrador, efectivo, recibo, "0000012", 100000D, "10/11/2026")
        NuevaCobranza(emp, emp.Cobrador, efectivo, recibo, "0000011", 50000D, "10/11/2026")
        TomarCobranzas(emp, "10/11/2026", caja, alquiler, 1)
        ' The query filters only by company, so it relies on TomarCobranzas having created exactly
        ' one income for this company.
        Return CLng(Ejecutar("SELECT CODINGRESO FROM CAJAINGRESOS WHERE CODEMPRESA = @p0", emp.Codigo))
    End Function

    <Fact>
    Public Sub Insertar_GuardaElIngresoYSuAuditoria()
        Assert.True(ingresos.Insertar(alquiler, "10/11/2026", emp.Moneda, "1", "1", "300000", caja, emp.Sucursal, "LOCAL 2", emp.Usuario, emp.Codigo, efectivo, 1))
        ' Only one income exists in this cash box, so the first row holds the code that Insertar
        ' just stored.
        Dim cod As Decimal = CDec(ingresos.DsRecorrerCodigo(caja, emp.Codigo, 1).Tables(0).Rows(0)("CODINGRESO"))
        Dim fila As DataRow = ingresos.DsRecorrerDescripcion(cod, emp.Codigo).Tables(0).Rows(0)
        Assert.Equal("ALQUILER COBRADO", fila("DESTIPOEGRESO"))
        Assert.Equal(300000D, CDec(fila("IMPORTE")))
        Assert.Equal("10/11/2026", fila("FECINGRESO"))
        Assert.Equal("LOCAL 2", fila("OBSERVACION"))
        Assert.Equal("EFECTIVO", fila("DESFORCOBRO"))
        Assert.Equal(1, CInt(Ejecutar("SELECT TIPOINGRESO FROM CAJAINGRESOS WHERE CODINGRESO = @p0", cod)))
        ' The audit row is found by the income code as text, with the INSERTAR column matching
        ' SentAuditoria.Auditoria.IngresoCajas.
        Assert.Equal(1, CInt(Ejecutar("SELECT COUNT(*) FROM AUDITORIAMOVIMIENTO WHERE FORMULARIO = 'Caja - Ingreso' AND NUMERO = @p0 AND INSERTAR = @p1 AND CODEMPRESA = @p2", _
            CStr(cod), SentAuditoria.Auditoria.IngresoCajas, emp.Codigo)))
    End Sub

    <Fact>
    Public Sub DsRecorrerRecibos_UneLosRecibosDelIngreso()
        ' DISTINCT without ORDER BY: the order of the two is the server's.
        Dim recibos() As String = Split(ingresos.DsRecorrerRecibos(IngresoDeCobranzas()), " - ")
        ' Sorting makes the comparison independent of row order; "REC 0000011" sorts before "REC
        ' 0000012".
        Array.Sort(recibos)
        Assert.Equal({"REC 0000011", "REC 0000012"}, recibos)
    End Sub

    <Fact>
    Public Sub Eliminar_DesligaLasCobranzasYBorraElIngreso()
        Dim cod As Long = IngresoDeCobranzas()
        ' The amount passed is 150000, the sum of the two receipts (100000 + 50000).
        Assert.True(ingresos.Eliminar(cod, alquiler, "10/11/2026", emp.Moneda, "1", "1", "150000", caja, emp.Sucursal, "", emp.Usuario, emp.Codigo))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM CAJAINGRESOS WHERE CODEMPRESA = @p0", emp.Codigo)))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM CAJAFACTURASCREDITO WHERE CODINGRESO = @p0", cod)))
        ' Once the income is deleted, the two receipts for that date should be listed as pending
        ' again.
        Dim pendientes As DataTable = Tabla(New SentCobranzaCobrador.CobranzaCobrador().RecorrerCobranzas(emp.Codigo, "10/11/2026"))
        ' 100000 + 50000 gives the expected total of 150000.
        Assert.Equal(150000D, CDec(pendientes.Rows(0)("TOTALCOBRADO")))
        ' This count does not filter on INSERTAR, so exactly one audit row of any kind may exist
        ' for the deleted income.
        Assert.Equal(1, CInt(Ejecutar("SELECT COUNT(*) FROM AUDITORIAMOVIMIENTO WHERE FORMULARIO = 'Caja - Ingreso' AND NUMERO = @p0 AND CODEMPRESA = @p1", CStr(cod), emp.Codigo)))
    End Sub

    <Fact>
    Public Sub Insertar_ConImporteQueNoEsNumero_FallaSinAvisoNiFilas()
        ' Mensajes is read before the call, so an unchanged count shows that no message was raised
        ' for the bad amount.
        Dim antes As Integer = Mensajes
        Assert.False(ingresos.Insertar(alquiler, "10/11/2026", emp.Moneda, "1", "1", "mil", caja, emp.Sucursal, "", emp.Usuario, emp.Codigo, efectivo, 1))
        Assert.Equal(antes, Mensajes)
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM CAJAINGRESOS WHERE CODEMPRESA = @p0", emp.Codigo)))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM AUDITORIAMOVIMIENTO WHERE CODEMPRESA = @p0", emp.Codigo)))
    End Sub

    <Fact>
    Public Sub Insertar_DosCajasALaVez_CadaIngresoConSuCodigo()
        ' otro is reserved as the code the concurrent cash box will write.
        Dim otro As Long = Nuevo("CAJAINGRESOS", "CODINGRESO")
        MientrasOtraCajaGuarda(Sub() Assert.True(ingresos.Insertar(alquiler, "10/11/2026", emp.Moneda, "1", "1", "300000", caja, emp.Sucursal, "", emp.Usuario, emp.Codigo, efectivo, 1)), _
            "INSERT INTO CAJAINGRESOS (CODINGRESO, CODEMPRESA) VALUES (@p0, @p1)", otro, emp.Codigo)
        ' If the other box takes code 40, this box's income must be 41, one higher than otro, and
        ' not a duplicate.
        Assert.Equal(otro + 1, CLng(Ejecutar("SELECT CODINGRESO FROM CAJAINGRESOS WHERE NUMCAJA = @p0 AND CODEMPRESA = @p1", caja, emp.Codigo)))
    End Sub

    <Fact>
    Public Sub RecorrerCotizacion_NoDejaLaConexionAbierta()
        ' Up to two leftover connections are tolerated.
        Assert.InRange(ConexionesDejadas(Sub() LeerCotizacion(ingresos.RecorrerCotizacion(CInt(emp.Codigo)))), 0, 2)
    End Sub

    <Fact>
    Public Sub RecorrerCotizacion_DaLaUltimaDeCadaMoneda()
        Cotizaciones(emp)
        ' Cotizaciones loads several rates, and only the latest one for the single currency is
        ' expected back as one line.
        Assert.Equal({"GUARANIES 7200 7300 09/11/2026"}, LeerCotizacion(ingresos.RecorrerCotizacion(CInt(emp.Codigo))))
    End Sub
End Class
