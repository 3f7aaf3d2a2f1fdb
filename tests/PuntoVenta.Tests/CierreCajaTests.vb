Public Class CierreCajaTests
    Private ReadOnly emp As New Empresa
    Private ReadOnly cierre As New SentCierreCaja.CierreCaja
    Private ReadOnly turno As Long = NuevoTurno(emp, "MAÑANA")
    Private ReadOnly efectivo As Long = NuevaFormaCobro(emp, "EFE", "EFECTIVO")
    Private ReadOnly tarjeta As Long = NuevaFormaCobro(emp, "TAR", "TARJETA")

    Sub New()
        NumeracionApertura(emp)
        Ejecutar("UPDATE MONEDA SET NUMMONEDA = 'GS' WHERE CODMONEDA = @p0", emp.Moneda)
    End Sub

    ' Cash movements of the opening (an income of a type with PRIORIDAD, an expense), written directly:
    ' 013 and 014 link a movement only to an opening of the movement's own day, and these fall on later days too.
    Private Function Ingreso(ByVal caja As Long, ByVal apertura As Long, ByVal prioridad As Integer, ByVal forma As Long, ByVal importe As Decimal, ByVal fecha As String) As Long
        Dim tipo As Long = Nuevo("TIPOEGRESO", "CODTIPOEGRESO")
        Ejecutar("INSERT INTO TIPOEGRESO (CODTIPOEGRESO, CODEMPRESA, DESTIPOEGRESO, PRIORIDAD) VALUES (@p0, @p1, 'FONDO', @p2)", tipo, emp.Codigo, prioridad)
        Dim cod As Long = Nuevo("CAJAINGRESOS", "CODINGRESO")
        Ejecutar("INSERT INTO CAJAINGRESOS (CODINGRESO, TIPOINGRESO, CODTIPOEGRESO, CODEMPRESA, NUMCAJA, CODTURNO, NUMAPERTURA, CODMONEDA, CODFORCOBRO, IMPORTE, FECINGRESO) " & _
            "VALUES (@p0, 1, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)", cod, tipo, emp.Codigo, caja, turno, apertura, emp.Moneda, forma, importe, fecha)
        Return cod
    End Function

    Private Function Egreso(ByVal caja As Long, ByVal apertura As Long) As Long
        Dim cod As Long = Nuevo("CAJAEGRESOS", "CODEGRESO")
        Ejecutar("INSERT INTO CAJAEGRESOS (CODEGRESO, CODEMPRESA, NUMCAJA, CODTURNO, NUMAPERTURA, CODMONEDA, CODFORCOBRO, IMPORTE, FECHAMOVIMIENTO) " & _
            "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, 5000, '20/11/2026')", cod, emp.Codigo, caja, turno, apertura, emp.Moneda, efectivo)
        Return cod
    End Function

    Private Function Cerrar(ByVal caja As Long, ByVal fecha As String, ByVal apertura As Long, ByVal saldo As DataTable) As Long
        Assert.True(cierre.RealizarCierre(caja, emp.Cobrador, emp.Usuario, emp.Codigo, fecha, saldo, emp.Sucursal, turno, apertura))
        Return CLng(Ejecutar("SELECT NUMCIERRE FROM CAJACIERRE WHERE NUMCAJA = @p0 AND FECCIERRE = CAST(@p1 AS DATETIME)", caja, fecha))
    End Function

    <Fact>
    Public Sub RealizarCierre_GuardaSaldosPorFormaYMarcaLosMovimientosDeLaApertura()
        Dim caja As Long = NuevaCaja(emp, "C1")
        Dim apertura As Long = Abrir(emp, caja, turno, "19/11/2026", Saldos(emp, efectivo, "200.000"))
        Dim fondo As Long = Ingreso(caja, apertura, 1, efectivo, 200000, "19/11/2026")
        Dim otro As Long = Ingreso(caja, apertura, 0, efectivo, 70000, "20/11/2026")
        Dim gasto As Long = Egreso(caja, apertura)
        Dim num As Long = Cerrar(caja, "20/11/2026", apertura, Saldos(emp, efectivo, "1.250.000", tarjeta, "300.000,5"))
        Assert.Equal(New Date(2026, 11, 19), Ejecutar("SELECT FECAPERTURA FROM CAJACIERRE WHERE NUMCIERRE = @p0", num))
        Assert.Equal(apertura, CLng(Ejecutar("SELECT NUMAPERTURA FROM CAJACIERRE WHERE NUMCIERRE = @p0 AND CODTURNO = @p1", num, turno)))
        Assert.Equal(200000D, CDec(Ejecutar("SELECT SALDOINICIAL FROM CAJASALDO WHERE NUMCIERRE = @p0 AND CODFORCOBRO = @p1", num, efectivo)))
        Assert.Equal(1250000D, CDec(Ejecutar("SELECT SALDOCIERRE FROM CAJASALDO WHERE NUMCIERRE = @p0 AND CODFORCOBRO = @p1", num, efectivo)))
        Assert.Equal(0D, CDec(Ejecutar("SELECT SALDOINICIAL FROM CAJASALDO WHERE NUMCIERRE = @p0 AND CODFORCOBRO = @p1", num, tarjeta)))
        Assert.Equal(300000.5D, CDec(Ejecutar("SELECT SALDOCIERRE FROM CAJASALDO WHERE NUMCIERRE = @p0 AND CODFORCOBRO = @p1", num, tarjeta)))
        For Each cod As Long In {fondo, otro}
            Assert.Equal(num, CLng(Ejecutar("SELECT NUMCIERRE FROM CAJAINGRESOS WHERE CODINGRESO = @p0", cod)))
        Next
        Assert.Equal(num, CLng(Ejecutar("SELECT NUMCIERRE FROM CAJAEGRESOS WHERE CODEGRESO = @p0", gasto)))
        Assert.Equal("GUARANIES", Ejecutar("SELECT MONEDA FROM AUDITORIAMOVIMIENTO WHERE FORMULARIO = 'Cierre de Caja' AND INSERTAR = 1 AND CODEMPRESA = @p0 AND NUMERO = @p1", emp.Codigo, " Cierre Nro.: " & num))
    End Sub

    <Fact>
    Public Sub RealizarCierre_ConImporteQueNoEsNumero_NoCierraNiMarcaMovimientos()
        Dim caja As Long = NuevaCaja(emp, "C5")
        Dim apertura As Long = Abrir(emp, caja, turno, "19/11/2026", Saldos(emp, efectivo, "1"))
        Dim gasto As Long = Egreso(caja, apertura)
        Dim mensajes As Integer = Datos.Mensajes
        Assert.False(cierre.RealizarCierre(caja, emp.Cobrador, emp.Usuario, emp.Codigo, "20/11/2026", Saldos(emp, efectivo, "mucho"), emp.Sucursal, turno, apertura))
        Assert.True(Datos.Mensajes > mensajes)
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM CAJACIERRE WHERE NUMCAJA = @p0", caja)))
        Assert.True(IsDBNull(Ejecutar("SELECT NUMCIERRE FROM CAJAEGRESOS WHERE CODEGRESO = @p0", gasto)))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM AUDITORIAMOVIMIENTO WHERE FORMULARIO = 'Cierre de Caja' AND CODEMPRESA = @p0", emp.Codigo)))
    End Sub

    <Fact>
    Public Sub VerificarCierre_YVerificarCierreFecha_SinCierreYConCierre()
        Dim caja As Long = NuevaCaja(emp, "C2")
        Assert.False(cierre.VerificarCierre(caja, emp.Codigo, "21/11/2026", "<=", turno))
        Assert.False(cierre.VerificarCierreFecha(caja, emp.Codigo, "21/11/2026", "", turno))
        Cerrar(caja, "21/11/2026", 0, Saldos(emp, efectivo, "10"))
        Assert.True(cierre.VerificarCierre(caja, emp.Codigo, "21/11/2026", "<=", turno))
        Assert.True(cierre.VerificarCierre(caja, emp.Codigo, "22/11/2026", ">", turno))
        Assert.False(cierre.VerificarCierre(caja, emp.Codigo, "22/11/2026", "<=", turno))
        Assert.True(cierre.VerificarCierreFecha(caja, emp.Codigo, "21/11/2026", "", turno))
        Assert.False(cierre.VerificarCierreFecha(caja, emp.Codigo, "22/11/2026", "", turno))
    End Sub

    <Fact>
    Public Sub DsRecorrerFormasCobroCierre_DevuelveLosSaldosDeEseCierre()
        Dim caja As Long = NuevaCaja(emp, "C3")
        Dim apertura As Long = Abrir(emp, caja, turno, "23/11/2026", Saldos(emp, efectivo, "1"))
        Dim num As Long = Cerrar(caja, "23/11/2026", apertura, Saldos(emp, tarjeta, "45.000"))
        Dim filas = Leer(cierre.DsRecorrerFormasCobroCierre(caja, emp.Codigo, "23/11/2026", turno))
        Assert.Equal(1, filas.Count)
        Assert.Equal("TARJETA", filas(0)("FORCOBRO"))
        Assert.Equal("GS", filas(0)("MONEDA"))
        Assert.Equal(45000D, CDec(filas(0)("IMPORTE")))
        Assert.Equal(num, CLng(filas(0)("NUMCIERRE")))
        Assert.Equal(apertura, CLng(filas(0)("NUMAPERTURA")))
        Assert.Empty(Leer(cierre.DsRecorrerFormasCobroCierre(caja, emp.Codigo, "24/11/2026", turno)))
    End Sub

    <Fact>
    Public Sub EliminarCierre_BorraCierreYSaldos_YSueltaLosMovimientos()
        Dim caja As Long = NuevaCaja(emp, "C4")
        Dim apertura As Long = Abrir(emp, caja, turno, "25/11/2026", Saldos(emp, efectivo, "1"))
        Dim fondo As Long = Ingreso(caja, apertura, 1, efectivo, 1000, "25/11/2026")
        Dim gasto As Long = Egreso(caja, apertura)
        Dim num As Long = Cerrar(caja, "25/11/2026", apertura, Saldos(emp, efectivo, "1.000"))
        Assert.True(cierre.EliminarCierre(caja, "26/11/2026", emp.Sucursal, emp.Usuario, emp.Codigo, turno, num))
        Assert.Equal(1, CInt(Ejecutar("SELECT COUNT(*) FROM CAJASALDO WHERE NUMCIERRE = @p0", num)))
        Assert.True(cierre.EliminarCierre(caja, "25/11/2026", emp.Sucursal, emp.Usuario, emp.Codigo, turno, num))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM CAJACIERRE WHERE NUMCIERRE = @p0", num)))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM CAJASALDO WHERE NUMCIERRE = @p0", num)))
        Assert.True(IsDBNull(Ejecutar("SELECT NUMCIERRE FROM CAJAINGRESOS WHERE CODINGRESO = @p0", fondo)))
        Assert.True(IsDBNull(Ejecutar("SELECT NUMCIERRE FROM CAJAEGRESOS WHERE CODEGRESO = @p0", gasto)))
        Assert.Equal(1, CInt(Ejecutar("SELECT COUNT(*) FROM AUDITORIAMOVIMIENTO WHERE FORMULARIO = 'Cierre de Caja' AND ELIMINAR = 1 AND FECHA1 = '25/11/2026' AND CODEMPRESA = @p0", emp.Codigo)))
    End Sub

    <Fact>
    Public Sub RecorrerCotizacion_DaLaUltimaCotizacionDeCadaMoneda()
        Cotizaciones(emp)
        Dim filas = Leer(cierre.RecorrerCotizacion(CInt(emp.Codigo)))
        Assert.Equal(1, filas.Count)
        Assert.Equal(7300D, CDec(filas(0)("FACTORVENTA")))
        Assert.Equal("09/11/2026", filas(0)("FECHA"))
    End Sub

    ' Fuel: litres metered on the day (closing reading - earlier reading - purge) less credit and cash sales,
    ' for the products of family 001 that have stock in the register's branch.
    <Fact>
    Public Sub VerificacionPrevia_DevuelveLoQueFaltaFacturarDeCadaCombustible()
        Dim caja As Long = NuevaCaja(emp, "V1")
        Dim familia As Long = Nuevo("FAMILIA", "CODFAMILIA")
        Ejecutar("INSERT INTO FAMILIA (CODFAMILIA, NUMFAMILIA) VALUES (@p0, '001')", familia)
        Dim iva As Long = Nuevo("IVA", "CODIVA")
        Ejecutar("INSERT INTO IVA (CODIVA, PORCENTAJEIVA, COHEFICIENTE) VALUES (@p0, 10, 11)", iva)
        Dim nafta As Long = Combustible(familia, iva, "NAFTA 95", True)
        Dim diesel As Long = Combustible(familia, iva, "DIESEL", True)
        Dim kerosene As Long = Combustible(familia, iva, "KEROSENE", False)
        Dim medidores As New Dictionary(Of Long, Long)
        For Each p As Long In {nafta, diesel, kerosene}
            medidores(p) = Nuevo("MEDIDORES", "CODMEDIDOR")
            Ejecutar("INSERT INTO MEDIDORES (CODMEDIDOR, NUMMEDIDOR, DESMEDIDOR, CODPRODUCTO, ACTIVO) VALUES (@p0, 'P', 'PICO', @p1, 1)", medidores(p), p)
        Next
        Dim medidor As New SentCierreMedidor.CierreMedidor
        Assert.True(medidor.RealizarCierre(caja, emp.Cobrador, emp.Usuario, emp.Codigo, "20/11/2026", _
            Lecturas(emp, medidores(nafta), "1.000", "0", medidores(diesel), "500", "0", medidores(kerosene), "0", "0"), emp.Sucursal, turno))
        Assert.True(medidor.RealizarCierre(caja, emp.Cobrador, emp.Usuario, emp.Codigo, "21/11/2026", _
            Lecturas(emp, medidores(nafta), "1.500", "10", medidores(diesel), "600", "0", medidores(kerosene), "50", "0"), emp.Sucursal, turno))
        Venta(caja, nafta, 1, 100)
        Venta(caja, nafta, 0, 150)
        Venta(caja, diesel, 0, 100)
        Dim dt As DataTable = cierre.VerificacionPrevia("V1", "V1", "21/11/2026", "21/11/2026", emp.Moneda, "GUARANIES", "1", 0, 0, _
            "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "MAÑANA", "MAÑANA", emp.Codigo)
        Assert.Equal(1, dt.Rows.Count)
        Dim f As DataRow = dt.Rows(0)
        Assert.Equal("NAFTA 95", f("Descripcion"))
        Assert.Equal("490", f("Cantidad"))
        Assert.Equal("100", f("Cantidad_Credito"))
        Assert.Equal("150", f("Cantidad_Contado"))
        Assert.Equal("240", f("Cantidad_Afacturar"))
        Assert.Equal("7500", f("Precio"))
        Assert.Equal("1800000", f("Total_Importe"))
    End Sub

    ' A product of the family with its price in the branch, and with or without stock there.
    Private Function Combustible(ByVal familia As Long, ByVal iva As Long, ByVal nombre As String, ByVal conStock As Boolean) As Long
        Dim cod As Long = Nuevo("PRODUCTOS", "CODPRODUCTO")
        Ejecutar("INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODIGOBARRA, DESPRODUCTO, CODFAMILIA, CODIVA) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", _
            cod, emp.Codigo, "779" & cod, nombre, familia, iva)
        Ejecutar("INSERT INTO PRECIO (CODPRODUCTO, CODEMPRESA, CODSUCURSAL, PRECIOVENTA) VALUES (@p0, @p1, @p2, 7500)", cod, emp.Codigo, emp.Sucursal)
        If conStock Then
            Ejecutar("INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, STOCKINICIAL, ULTIMOINVENTARIO) VALUES (@p0, @p1, 10000, '1/1/2026')", cod, emp.Sucursal)
        End If
        Return cod
    End Function

    ' A sale of the day at the register (MODALIDADPAGO 1 credit, 0 cash); the sale jobs of 001 are tested on their own.
    Private Sub Venta(ByVal caja As Long, ByVal producto As Long, ByVal modalidad As Integer, ByVal litros As Decimal)
        Dim cod As Long = Nuevo("VENTAS", "CODVENTA")
        Ejecutar("INSERT INTO VENTAS (CODVENTA, CODEMPRESA, CODSUCURSAL, FECHAVENTA, MODALIDADPAGO, ESTADO, NUMCAJA, CODTURNO) VALUES (@p0, @p1, @p2, '21/11/2026', @p3, 0, @p4, @p5)", _
            cod, emp.Codigo, emp.Sucursal, modalidad, caja, turno)
        Ejecutar("INSERT INTO VENTASDETALLE (CODVENTA, LINEANUMERO, CODPRODUCTO, CANTIDADVENTA, PRECIOVENTALISTA, IMPORTELINEA, IMPORTEDESCUENTO) VALUES (@p0, 1, @p1, @p2, 7500, @p3, 0)", _
            cod, producto, litros, litros * 7500)
    End Sub
End Class
