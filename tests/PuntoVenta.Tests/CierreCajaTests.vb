''' <summary>
''' Exercises SentCierreCaja.CierreCaja, the register closing. A DiaCaja fixture supplies the
''' company, shift and payment forms and records a day's movements; Cerrar closes the register and
''' returns the closing number; Cerrados shows which income and expense rows carry that number. The
''' tests check CAJACIERRE, the per-form balances in CAJASALDO and the audit in AUDITORIAMOVIMIENTO.
''' They also cover VerificarCierre and VerificarCierreFecha, the listing of a closing's balances,
''' deletion, exchange rates, numbering under a concurrent insert and connection release. Finally,
''' the fuel pre-check VerificacionPrevia is fed by meter closings and sales made here.
''' </summary>
Public Class CierreCajaTests
    Private ReadOnly d As New DiaCaja
    ''' <summary>
    ''' Field initializers run in declaration order, so d must stay above emp, turno, efectivo and
    ''' tarjeta, which all read from it.
    ''' </summary>
    Private ReadOnly emp As Empresa = d.emp
    Private ReadOnly cierre As New SentCierreCaja.CierreCaja
    Private ReadOnly turno As Long = d.Turno
    Private ReadOnly efectivo As Long = d.Efe
    Private ReadOnly tarjeta As Long = d.Tar

    ''' <summary>
    ''' Fails the test when RealizarCierre returns False, then finds the closing by register and
    ''' date; the lookup assumes a single closing of that register on that date.
    ''' </summary>
    Private Function Cerrar(ByVal caja As Long, ByVal fecha As String, ByVal apertura As Long, ByVal saldo As DataTable) As Long
        Assert.True(cierre.RealizarCierre(caja, emp.Cobrador, emp.Usuario, emp.Codigo, fecha, saldo, emp.Sucursal, turno, apertura))
        Return CLng(Ejecutar("SELECT NUMCIERRE FROM CAJACIERRE WHERE NUMCAJA = @p0 AND FECCIERRE = CAST(@p1 AS DATETIME)", caja, fecha))
    End Function

    ' Per table, the register's movements as "n m": n in all, m with that closing number (0: not closed).
    Private Function Cerrados(ByVal caja As Long, ByVal num As Object) As String()
        ' The income table comes first, so each result reads {income, expense}; the table names
        ' come only from this fixed pair.
        Return {"CAJAINGRESOS", "CAJAEGRESOS"}.Select(Function(t) CStr(Ejecutar("SELECT COUNT(*) FROM " & t & " WHERE NUMCAJA = @p0 AND CODEMPRESA = @p1", caja, emp.Codigo) & " " & _
            Ejecutar("SELECT COUNT(*) FROM " & t & " WHERE NUMCAJA = @p0 AND CODEMPRESA = @p1 AND ISNULL(NUMCIERRE, 0) = @p2", caja, emp.Codigo, num))).ToArray()
    End Function

    ' One day of register B1 as the screens join it: the opening (010), a manual income (014), an expense (013), a cash
    ' invoice paid (012) and the receipts of two collectors (002) taken into cash (004); the closing (011) the next morning.
    <Fact>
    Public Sub RealizarCierre_SumaLosIngresosDelDiaPorFormaYCierraTodosLosMovimientos()
        Dim caja As Long = NuevaCaja(emp, "B1")
        Dim apertura As Long = d.Abrir(caja, DiaCaja.Dia)
        d.Ingresar(caja, DiaCaja.Dia, "300000")
        d.Egresar(caja, DiaCaja.Dia, "30000")
        d.Cobrar(caja, DiaCaja.Dia, d.Vender(caja, DiaCaja.Dia, 150000), "0", d.Gs(efectivo, "150.000"))
        Dim rosa As Long = Nuevo("COBRADOR", "CODCOBRADOR")
        Ejecutar("INSERT INTO COBRADOR (CODCOBRADOR, NUMCOBRADOR, DESCOBRADOR, CODEMPRESA) VALUES (@p0, 'R', 'ROSA', @p1)", rosa, emp.Codigo)
        Dim recibo As Long = NuevoComprobante(emp, "REC", "0")
        ' Three receipts belong to the company's collector (two cash, one cheque) and one belongs
        ' to ROSA in cash; TomarCobranzas then turns them into register income under a new income
        ' type.
        NuevaCobranza(emp, emp.Cobrador, efectivo, recibo, "0000001", 150000D, DiaCaja.Dia)
        NuevaCobranza(emp, emp.Cobrador, efectivo, recibo, "0000002", 80000D, DiaCaja.Dia)
        NuevaCobranza(emp, emp.Cobrador, d.Che, recibo, "0000003", 200000D, DiaCaja.Dia)
        NuevaCobranza(emp, rosa, efectivo, recibo, "0000004", 60000D, DiaCaja.Dia)
        TomarCobranzas(emp, DiaCaja.Dia, caja, NuevoTipoEgreso(emp, "I2", "COBRANZAS", 1, 0), turno)

        ' Amounts are typed with dot thousands and a comma decimal, so "300.000,5" must become
        ' 300000.5; the closing is dated the day after the opening.
        Dim num As Long = Cerrar(caja, "11/11/2026", apertura, Saldos(emp, efectivo, "1.250.000", d.Che, "200.000", tarjeta, "300.000,5"))
        ' FECAPERTURA holds the opening's day (10 Nov), not the day of the closing.
        Assert.Equal(New Date(2026, 11, 10), Ejecutar("SELECT FECAPERTURA FROM CAJACIERRE WHERE NUMCIERRE = @p0", num))
        Assert.Equal(apertura, CLng(Ejecutar("SELECT NUMAPERTURA FROM CAJACIERRE WHERE NUMCIERRE = @p0 AND CODTURNO = @p1", num, turno)))
        ' Opening balance: the income of types with PRIORIDAD 1 (the manual one and the collectors') by payment form;
        ' closing balance: the amounts typed.
        Dim saldo = Function(forma As Long, campo As String) CDec(Ejecutar("SELECT " & campo & " FROM CAJASALDO WHERE NUMCIERRE = @p0 AND CODFORCOBRO = @p1", num, forma))
        ' Cash: 300000 manual + 150000 + 80000 + 60000 from collectors = 590000, while the paid
        ' invoice's 150000 and the 30000 expense stay out. Cheque: 200000. Card had no income, so
        ' its opening balance is 0 even though a closing amount was typed for it.
        Assert.Equal({590000D, 200000D, 0D}, {efectivo, d.Che, tarjeta}.Select(Function(f) saldo(f, "SALDOINICIAL")))
        Assert.Equal({1250000D, 200000D, 300000.5D}, {efectivo, d.Che, tarjeta}.Select(Function(f) saldo(f, "SALDOCIERRE")))
        ' All 5 income rows and the single expense row of the register carry the new closing
        ' number, so none is left open.
        Assert.Equal({"5 5", "1 1"}, Cerrados(caja, num))
        ' NUMERO keeps the leading space of " Cierre Nro.: ", and the currency is stored by name.
        Assert.Equal("GUARANIES", Ejecutar("SELECT MONEDA FROM AUDITORIAMOVIMIENTO WHERE FORMULARIO = 'Cierre de Caja' AND INSERTAR = 1 AND CODEMPRESA = @p0 AND NUMERO = @p1", emp.Codigo, " Cierre Nro.: " & num))
    End Sub

    <Fact>
    Public Sub RealizarCierre_ConImporteQueNoEsNumero_NoCierraNiMarcaMovimientos()
        Dim caja As Long = NuevaCaja(emp, "C5")
        Dim apertura As Long = d.Abrir(caja, "19/11/2026")
        d.Egresar(caja, "19/11/2026", "5000")
        Dim mensajes As Integer = Datos.Mensajes
        ' "mucho" is not an amount, so the call returns False, and Datos.Mensajes must grow so
        ' that the failure is reported.
        Assert.False(cierre.RealizarCierre(caja, emp.Cobrador, emp.Usuario, emp.Codigo, "20/11/2026", Saldos(emp, efectivo, "mucho"), emp.Sucursal, turno, apertura))
        Assert.True(Datos.Mensajes > mensajes)
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM CAJACIERRE WHERE NUMCAJA = @p0", caja)))
        ' There is no closing row and no audit, and the day's only movement, the 5000 expense,
        ' still has no closing number.
        Assert.Equal({"0 0", "1 1"}, Cerrados(caja, 0))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM AUDITORIAMOVIMIENTO WHERE FORMULARIO = 'Cierre de Caja' AND CODEMPRESA = @p0", emp.Codigo)))
    End Sub

    <Fact>
    Public Sub VerificarCierre_YVerificarCierreFecha_SinCierreYConCierre()
        Dim caja As Long = NuevaCaja(emp, "C2")
        ' With no closing yet, both checks give False.
        Assert.False(cierre.VerificarCierre(caja, emp.Codigo, "21/11/2026", "<=", turno))
        Assert.False(cierre.VerificarCierreFecha(caja, emp.Codigo, "21/11/2026", "", turno))
        ' Closed with opening number 0; RealizarCierre accepts a closing that has no opening.
        Cerrar(caja, "21/11/2026", 0, Saldos(emp, efectivo, "10"))
        ' After the 21/11 closing, the results match comparing the given date with the closing's
        ' date by the operator: 21 <= 21 and 22 > 21 hold, while 22 <= 21 does not.
        Assert.True(cierre.VerificarCierre(caja, emp.Codigo, "21/11/2026", "<=", turno))
        Assert.True(cierre.VerificarCierre(caja, emp.Codigo, "22/11/2026", ">", turno))
        Assert.False(cierre.VerificarCierre(caja, emp.Codigo, "22/11/2026", "<=", turno))
        ' VerificarCierreFecha with an empty operator matches only the exact day.
        Assert.True(cierre.VerificarCierreFecha(caja, emp.Codigo, "21/11/2026", "", turno))
        Assert.False(cierre.VerificarCierreFecha(caja, emp.Codigo, "22/11/2026", "", turno))
    End Sub

    <Fact>
    Public Sub DsRecorrerFormasCobroCierre_DevuelveLosSaldosDeEseCierre()
        Dim caja As Long = NuevaCaja(emp, "C3")
        Dim apertura As Long = d.Abrir(caja, "23/11/2026")
        Dim num As Long = Cerrar(caja, "23/11/2026", apertura, Saldos(emp, tarjeta, "45.000"))
        ' Returns one row per balance of the closing made on that date, with the form by name, the
        ' currency as GS, the typed amount, and both the closing and the opening numbers.
        Dim filas = Leer(cierre.DsRecorrerFormasCobroCierre(caja, emp.Codigo, "23/11/2026", turno))
        Assert.Equal(1, filas.Count)
        Assert.Equal("TARJETA", filas(0)("FORCOBRO"))
        Assert.Equal("GS", filas(0)("MONEDA"))
        Assert.Equal(45000D, CDec(filas(0)("IMPORTE")))
        Assert.Equal(num, CLng(filas(0)("NUMCIERRE")))
        Assert.Equal(apertura, CLng(filas(0)("NUMAPERTURA")))
        ' A date with no closing gives no rows.
        Assert.Empty(Leer(cierre.DsRecorrerFormasCobroCierre(caja, emp.Codigo, "24/11/2026", turno)))
    End Sub

    <Fact>
    Public Sub EliminarCierre_BorraCierreYSaldos_YSueltaLosMovimientos()
        Dim caja As Long = NuevaCaja(emp, "C4")
        Dim apertura As Long = d.Abrir(caja, "25/11/2026")
        d.Ingresar(caja, "25/11/2026", "1000")
        d.Egresar(caja, "25/11/2026", "5000")
        Dim num As Long = Cerrar(caja, "25/11/2026", apertura, Saldos(emp, efectivo, "1.000"))
        ' With a date that is not the closing's, the call still returns True but the balance
        ' stays, so deletion depends on the date as well as the number.
        Assert.True(cierre.EliminarCierre(caja, "26/11/2026", emp.Sucursal, emp.Usuario, emp.Codigo, turno, num))
        Assert.Equal(1, CInt(Ejecutar("SELECT COUNT(*) FROM CAJASALDO WHERE NUMCIERRE = @p0", num)))
        Assert.True(cierre.EliminarCierre(caja, "25/11/2026", emp.Sucursal, emp.Usuario, emp.Codigo, turno, num))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM CAJACIERRE WHERE NUMCIERRE = @p0", num)))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM CAJASALDO WHERE NUMCIERRE = @p0", num)))
        ' Both movements are released back to having no closing number.
        Assert.Equal({"1 1", "1 1"}, Cerrados(caja, 0))
        ' Deletion is audited with ELIMINAR = 1 and the closing date as text in FECHA1.
        Assert.Equal(1, CInt(Ejecutar("SELECT COUNT(*) FROM AUDITORIAMOVIMIENTO WHERE FORMULARIO = 'Cierre de Caja' AND ELIMINAR = 1 AND FECHA1 = '25/11/2026' AND CODEMPRESA = @p0", emp.Codigo)))
    End Sub

    <Fact>
    Public Sub RecorrerCotizacion_DaLaUltimaCotizacionDeCadaMoneda()
        Cotizaciones(emp)
        ' RecorrerCotizacion takes the company as an Integer and returns one row per currency,
        ' with the date as zero-padded text.
        Dim filas = Leer(cierre.RecorrerCotizacion(CInt(emp.Codigo)))
        Assert.Equal(1, filas.Count)
        Assert.Equal(7300D, CDec(filas(0)("FACTORVENTA")))
        Assert.Equal("09/11/2026", filas(0)("FECHA"))
    End Sub

    <Fact>
    Public Sub RealizarCierre_DosCajasALaVez_CadaCierreConSuNumero()
        Dim caja As Long = NuevaCaja(emp, "C6")
        ' MientrasOtraCajaGuarda runs the closing while another session inserts a CAJACIERRE row
        ' numbered otro; the closing must then take otro + 1 instead of colliding with it.
        Dim otro As Long = Nuevo("CAJACIERRE", "NUMCIERRE")
        MientrasOtraCajaGuarda(Sub() Assert.True(cierre.RealizarCierre(caja, emp.Cobrador, emp.Usuario, emp.Codigo, "27/11/2026", Saldos(emp, efectivo, "10"), emp.Sucursal, turno, 0)), _
            "INSERT INTO CAJACIERRE (NUMCIERRE) VALUES (@p0)", otro)
        Assert.Equal(otro + 1, CLng(Ejecutar("SELECT NUMCIERRE FROM CAJACIERRE WHERE NUMCAJA = @p0", caja)))
    End Sub

    <Fact>
    Public Sub LosTrabajos_NoDejanConexionesAbiertas()
        Dim caja As Long = NuevaCaja(emp, "C7")
        ' ConexionesDejadas counts the connections each job leaves open, and up to 2 are
        ' tolerated; the "no es fecha" call checks that a failing lookup also releases its
        ' connection.
        Assert.InRange(ConexionesDejadas(Sub() cierre.RealizarCierre(caja, emp.Cobrador, emp.Usuario, emp.Codigo, "28/11/2026", Saldos(emp, efectivo, "10"), emp.Sucursal, turno, 0)), 0, 2)
        Assert.InRange(ConexionesDejadas(Sub() Leer(cierre.RecorrerCotizacion(CInt(emp.Codigo)))), 0, 2)
        Assert.InRange(ConexionesDejadas(Sub() Leer(cierre.DsRecorrerFormasCobroCierre(caja, emp.Codigo, "28/11/2026", turno))), 0, 2)
        Assert.InRange(ConexionesDejadas(Sub() cierre.DsRecorrerFormasCobroCierre(caja, emp.Codigo, "no es fecha", turno)), 0, 2)
        Assert.InRange(ConexionesDejadas(Sub() cierre.EliminarCierre(caja, "29/11/2026", emp.Sucursal, emp.Usuario, emp.Codigo, turno, 0)), 0, 2)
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
        ' NAFTA and DIESEL get stock in the branch and KEROSENE gets none, so kerosene's 50
        ' metered litres never appear.
        Dim nafta As Long = Combustible(familia, iva, "NAFTA 95", True)
        Dim diesel As Long = Combustible(familia, iva, "DIESEL", True)
        Dim kerosene As Long = Combustible(familia, iva, "KEROSENE", False)
        Dim medidores As New Dictionary(Of Long, Long)
        For Each p As Long In {nafta, diesel, kerosene}
            medidores(p) = Nuevo("MEDIDORES", "CODMEDIDOR")
            ' One active meter is created per product, tying each reading to its fuel.
            Ejecutar("INSERT INTO MEDIDORES (CODMEDIDOR, NUMMEDIDOR, DESMEDIDOR, CODPRODUCTO, ACTIVO) VALUES (@p0, 'P', 'PICO', @p1, 1)", medidores(p), p)
        Next
        Dim medidor As New SentCierreMedidor.CierreMedidor
        ' The 20/11 closing gives each meter's earlier reading, and the 21/11 closing, the day
        ' being checked, gives the closing reading and the purge.
        Assert.True(medidor.RealizarCierre(caja, emp.Cobrador, emp.Usuario, emp.Codigo, "20/11/2026", _
            Lecturas(emp, medidores(nafta), "1.000", "0", medidores(diesel), "500", "0", medidores(kerosene), "0", "0"), emp.Sucursal, turno))
        Assert.True(medidor.RealizarCierre(caja, emp.Cobrador, emp.Usuario, emp.Codigo, "21/11/2026", _
            Lecturas(emp, medidores(nafta), "1.500", "10", medidores(diesel), "600", "0", medidores(kerosene), "50", "0"), emp.Sucursal, turno))
        ' Nafta sells 100 litres on credit (1) and 150 cash (0); diesel sells 100 cash.
        Venta(caja, nafta, 1, 100)
        Venta(caja, nafta, 0, 150)
        Venta(caja, diesel, 0, 100)
        ' The register is passed by its number "V1" as both bounds of the range, and 21/11 as both
        ' dates.
        Dim dt As DataTable = cierre.VerificacionPrevia("V1", "V1", "21/11/2026", "21/11/2026", emp.Moneda, "GUARANIES", "1", 0, 0, _
            "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "MAÑANA", "MAÑANA", emp.Codigo)
        ' Nafta: 1500 - 1000 - 10 purge = 490 metered; 490 - 100 credit - 150 cash = 240 to
        ' invoice; 240 × 7500 = 1800000. Diesel: 600 - 500 = 100 metered, all sold cash, and it is
        ' not among the rows. Every value comes back as text.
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
        ' The barcode is built from the code, so each product gets its own.
        Ejecutar("INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODIGOBARRA, DESPRODUCTO, CODFAMILIA, CODIVA) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", _
            cod, emp.Codigo, "779" & cod, nombre, familia, iva)
        ' The price 7500 is the same one that Venta writes and that the expected Precio holds.
        Ejecutar("INSERT INTO PRECIO (CODPRODUCTO, CODEMPRESA, CODSUCURSAL, PRECIOVENTA) VALUES (@p0, @p1, @p2, 7500)", cod, emp.Codigo, emp.Sucursal)
        If conStock Then
            ' Without this row the product is left out of VerificacionPrevia.
            Ejecutar("INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, STOCKINICIAL, ULTIMOINVENTARIO) VALUES (@p0, @p1, 10000, '1/1/2026')", cod, emp.Sucursal)
        End If
        Return cod
    End Function

    ' A sale of the day at the register (MODALIDADPAGO 1 credit, 0 cash); the sale jobs of 001 are tested on their own.
    Private Sub Venta(ByVal caja As Long, ByVal producto As Long, ByVal modalidad As Integer, ByVal litros As Decimal)
        Dim cod As Long = Nuevo("VENTAS", "CODVENTA")
        Ejecutar("INSERT INTO VENTAS (CODVENTA, CODEMPRESA, CODSUCURSAL, FECHAVENTA, MODALIDADPAGO, ESTADO, NUMCAJA, CODTURNO) VALUES (@p0, @p1, @p2, '21/11/2026', @p3, 0, @p4, @p5)", _
            cod, emp.Codigo, emp.Sucursal, modalidad, caja, turno)
        ' IMPORTELINEA is litres × 7500, for example 100 litres → 750000, on the same day that
        ' VerificacionPrevia checks.
        Ejecutar("INSERT INTO VENTASDETALLE (CODVENTA, LINEANUMERO, CODPRODUCTO, CANTIDADVENTA, PRECIOVENTALISTA, IMPORTELINEA, IMPORTEDESCUENTO) VALUES (@p0, 1, @p1, @p2, 7500, @p3, 0)", _
            cod, producto, litros, litros * 7500)
    End Sub
End Class
