' What the register opening and closing tests share: a register, shift and payment forms of the
' test's company, the balance and meter tables the screens hand over, and an opening made through 010.
Friend Module CajasDePrueba
    ''' <summary>
    ''' Takes a code from Nuevo for the TURNO table's CODTURNO column, then writes the row itself
    ''' with INDICE 1. The returned code is the turno that Abrir, RealizarApertura and both
    ''' Verificar calls are given.
    ''' </summary>
    Friend Function NuevoTurno(ByVal emp As Empresa, ByVal numero As String, ByVal descripcion As String) As Long
        Dim cod As Long = Nuevo("TURNO", "CODTURNO")
        Ejecutar("INSERT INTO TURNO (CODTURNO, CODEMPRESA, NUMTURNO, DESTURNO, INDICE) VALUES (@p0, @p1, @p2, @p3, 1)", cod, emp.Codigo, numero, descripcion)
        Return cod
    End Function

    ' The balances table of 010/011: one row per payment form and currency, amounts as typed ("1.234,56").
    Friend Function Saldos(ByVal emp As Empresa, ByVal ParamArray formaImporte() As Object) As DataTable
        Dim t As New DataTable
        ' The columns are untyped, so the amounts stay text and the code under test has to parse
        ' them.
        For Each col As String In {"CodForCobro", "CodMoneda", "Cotizacion1", "Cotizacion2", "Importe"}
            t.Columns.Add(col)
        Next
        ' formaImporte holds pairs of payment form and amount, so i steps by 2 and reads i + 1. An
        ' odd count throws IndexOutOfRangeException on the last pass. Every row gets the company's
        ' currency and rates of "1". For example, (efectivo, "1.500.000", tarjeta, "250.000,50")
        ' gives two rows, which the test at 185 expects back as 1500000 and 250000.5.
        For i As Integer = 0 To formaImporte.Length - 1 Step 2
            t.Rows.Add(formaImporte(i), emp.Moneda, "1", "1", formaImporte(i + 1))
        Next
        Return t
    End Function

    ' The readings table of 009: meter, litres and purge as typed ("1.234,5").
    Friend Function Lecturas(ByVal emp As Empresa, ByVal ParamArray medidorCantidadPurga() As Object) As DataTable
        Dim t As New DataTable
        For Each col As String In {"CODMEDIDOR", "CODMONEDA", "COTIZACION1", "COTIZACION2", "CANTIDAD", "PURGA"}
            t.Columns.Add(col)
        Next
        ' The values come in triples (meter, quantity, purge). Any length that is not a multiple
        ' of 3 throws on the last pass.
        For i As Integer = 0 To medidorCantidadPurga.Length - 1 Step 3
            t.Rows.Add(medidorCantidadPurga(i), emp.Moneda, "1", "1", medidorCantidadPurga(i + 1), medidorCantidadPurga(i + 2))
        Next
        Return t
    End Function

    ' The opening number comes from DETPC (document type APT, IP 001) of the company's branch: this
    ' gives the branch one whose next number is not in use yet.
    Friend Sub NumeracionApertura(ByVal emp As Empresa)
        ' MIN takes the lowest APT document type of any company. Only when none exists is one
        ' created for this company.
        Dim apt As Object = Ejecutar("SELECT MIN(CODCOMPROBANTE) FROM TIPOCOMPROBANTE WHERE NUMTIPOCOMPRO = 'APT'")
        If IsDBNull(apt) Then
            apt = Nuevo("TIPOCOMPROBANTE", "CODCOMPROBANTE")
            Ejecutar("INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, CODEMPRESA, NUMTIPOCOMPRO, DESCOMPROBANTE) VALUES (@p0, @p1, 'APT', 'APERTURA DE CAJA')", apt, emp.Codigo)
        End If
        ' ULTIMO is stored one below the code Nuevo yields for NUMAPERTURA. An opening that adds
        ' one to ULTIMO therefore lands on that code, and the test at 182 expects exactly that.
        Ejecutar("INSERT INTO DETPC (CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, IP, ULTIMO) VALUES (@p0, @p1, @p2, '001', @p3)", _
            emp.Codigo, emp.Sucursal, apt, Nuevo("CAJAAPERTURA", "NUMAPERTURA") - 1)
    End Sub

    ' Opens the register through 010 and returns the opening's number.
    Friend Function Abrir(ByVal emp As Empresa, ByVal caja As Long, ByVal turno As Long, ByVal fecha As String, ByVal saldo As DataTable) As Long
        ' The Assert makes a failed opening fail the calling test here. The lookup reads fecha as
        ' d/M/yyyy through CAST; the test at 184 expects "3/11/2026" to be 3 November. If no row
        ' matches, CLng of the empty result throws.
        Assert.True(New SentAperturaCaja.AperturaCaja().RealizarApertura(caja, emp.Cobrador, emp.Usuario, emp.Codigo, fecha, saldo, emp.Sucursal, turno))
        Return CLng(Ejecutar("SELECT NUMAPERTURA FROM CAJAAPERTURA WHERE NUMCAJA = @p0 AND CODTURNO = @p1 AND FECAPERTURA = CAST(@p2 AS DATETIME)", caja, turno, fecha))
    End Function

    ' Every row of a reader as column name -> value, then closes it.
    Friend Function Leer(ByVal dr As SqlClient.SqlDataReader) As List(Of Dictionary(Of String, Object))
        Dim l As New List(Of Dictionary(Of String, Object))
        While dr.Read()
            ' Keys ignore case, so tests can write "CODFORCOBRO" however the query spells it. A
            ' repeated column name keeps the last value.
            Dim f As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 0 To dr.FieldCount - 1
                f(dr.GetName(i)) = dr.GetValue(i)
            Next
            l.Add(f)
        End While
        ' The reader is closed only after its last row has been read.
        dr.Close()
        Return l
    End Function
End Module

''' <summary>
''' xUnit builds a new instance for every test, so each test gets its own company, shift and payment
''' forms. The fields initialize in declaration order, so emp must stay above turno, efectivo and
''' tarjeta, which use it.
''' </summary>
Public Class AperturaCajaTests
    Private ReadOnly emp As New Empresa
    Private ReadOnly apertura As New SentAperturaCaja.AperturaCaja
    Private ReadOnly turno As Long = NuevoTurno(emp, "1", "MAÑANA")
    Private ReadOnly efectivo As Long = NuevaFormaCobro(emp, "EFE", "EFECTIVO")
    Private ReadOnly tarjeta As Long = NuevaFormaCobro(emp, "TAR", "TARJETA")

    Sub New()
        ' This runs after the field initializers, so the DETPC row belongs to the company just
        ' built. The MONEDA update supplies the "GS" expected at 225.
        NumeracionApertura(emp)
        Ejecutar("UPDATE MONEDA SET NUMMONEDA = 'GS' WHERE CODMONEDA = @p0", emp.Moneda)
    End Sub

    <Fact>
    Public Sub RealizarApertura_GuardaCabeceraUnSaldoPorFilaYAvanzaLaNumeracion()
        Dim caja As Long = NuevaCaja(emp, "A1")
        ' The constructor gives the company a single DETPC row, so this scalar is that row's
        ' ULTIMO.
        Dim antes As Long = CLng(Ejecutar("SELECT ULTIMO FROM DETPC WHERE CODEMPRESA = @p0", emp.Codigo))
        Dim num As Long = Abrir(emp, caja, turno, "3/11/2026", Saldos(emp, efectivo, "1.500.000", tarjeta, "250.000,50"))
        Assert.Equal(antes + 1, num)
        Assert.Equal(num, CLng(Ejecutar("SELECT ULTIMO FROM DETPC WHERE CODEMPRESA = @p0", emp.Codigo)))
        Assert.Equal(New Date(2026, 11, 3), Ejecutar("SELECT FECAPERTURA FROM CAJAAPERTURA WHERE NUMAPERTURA = @p0 AND FECCIERRE IS NULL AND CODCOBRADOR = @p1", num, emp.Cobrador))
        Assert.Equal(1500000D, CDec(Ejecutar("SELECT SALDOINICIAL FROM CAJASALDOAPERTURA WHERE NUMAPERTURA = @p0 AND CODFORCOBRO = @p1 AND SALDOCIERRE = 0", num, efectivo)))
        Assert.Equal(250000.5D, CDec(Ejecutar("SELECT SALDOINICIAL FROM CAJASALDOAPERTURA WHERE NUMAPERTURA = @p0 AND CODFORCOBRO = @p1", num, tarjeta)))
        Assert.Equal(2, CInt(Ejecutar("SELECT COUNT(*) FROM CAJASALDOAPERTURA WHERE NUMAPERTURA = @p0", num)))
        ' The audit NUMERO text starts with a space, followed by "Apertura Nro.:" and the number.
        Assert.Equal("GUARANIES", Ejecutar("SELECT MONEDA FROM AUDITORIAMOVIMIENTO WHERE FORMULARIO = 'Apertura de Caja' AND INSERTAR = 1 AND CODEMPRESA = @p0 AND NUMERO = @p1", emp.Codigo, " Apertura Nro.: " & num))
    End Sub

    <Fact>
    Public Sub RealizarApertura_ConImporteQueNoEsNumero_NoGuardaNadaNiGastaNumero()
        Dim caja As Long = NuevaCaja(emp, "A2")
        Dim antes As Object = Ejecutar("SELECT ULTIMO FROM DETPC WHERE CODEMPRESA = @p0", emp.Codigo)
        Dim mensajes As Integer = Datos.Mensajes
        Assert.False(apertura.RealizarApertura(caja, emp.Cobrador, emp.Usuario, emp.Codigo, "3/11/2026", Saldos(emp, efectivo, "1.500.000", tarjeta, "mil"), emp.Sucursal, turno))
        Assert.True(Datos.Mensajes > mensajes)
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM CAJAAPERTURA WHERE NUMCAJA = @p0", caja)))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM CAJASALDOAPERTURA WHERE NUMAPERTURA = @p0", CLng(antes) + 1)))
        Assert.Equal(antes, Ejecutar("SELECT ULTIMO FROM DETPC WHERE CODEMPRESA = @p0", emp.Codigo))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM AUDITORIAMOVIMIENTO WHERE CODEMPRESA = @p0", emp.Codigo)))
    End Sub

    <Fact>
    Public Sub VerificarApertura_ComparaConLaUltimaApertura_YVerificarAperturaFechaConEseDia()
        Dim caja As Long = NuevaCaja(emp, "A3")
        Assert.False(apertura.VerificarApertura(caja, emp.Codigo, "3/11/2026", "<=", turno))
        Assert.False(apertura.VerificarAperturaFecha(caja, emp.Codigo, "3/11/2026", "=", turno))
        Abrir(emp, caja, turno, "3/11/2026", Saldos(emp, efectivo, "100"))
        Assert.True(apertura.VerificarApertura(caja, emp.Codigo, "3/11/2026", "=", turno))
        Assert.True(apertura.VerificarApertura(caja, emp.Codigo, "2/11/2026", "<", turno))
        Assert.False(apertura.VerificarApertura(caja, emp.Codigo, "4/11/2026", "<=", turno))
        Assert.True(apertura.VerificarAperturaFecha(caja, emp.Codigo, "3/11/2026", "", turno))
        Assert.False(apertura.VerificarAperturaFecha(caja, emp.Codigo, "4/11/2026", "", turno))
        Assert.False(apertura.VerificarAperturaFecha(caja, emp.Codigo, "3/11/2026", "", NuevoTurno(emp, "2", "TARDE")))
    End Sub

    <Fact>
    Public Sub DsRecorrerFormasCobroApertura_DevuelveLosSaldosDeEseDiaYTurno()
        Dim caja As Long = NuevaCaja(emp, "A4")
        Dim num As Long = Abrir(emp, caja, turno, "5/11/2026", Saldos(emp, efectivo, "80.000", tarjeta, "20.000"))
        ' Rows are sorted by CODFORCOBRO because the reader's order is not fixed. The test assumes
        ' efectivo, created first, has the lower code. A day with no opening yields no rows.
        Dim filas = Leer(apertura.DsRecorrerFormasCobroApertura(caja, emp.Codigo, "5/11/2026", turno)).OrderBy(Function(f) CLng(f("CODFORCOBRO"))).ToList()
        Assert.Equal(2, filas.Count)
        Assert.Equal("EFECTIVO", filas(0)("FORCOBRO"))
        Assert.Equal("GS", filas(0)("MONEDA"))
        Assert.Equal(80000D, CDec(filas(0)("IMPORTE")))
        Assert.Equal(1D, CDec(filas(0)("COTIZACION1")))
        Assert.Equal(num, CLng(filas(0)("NUMAPERTURA")))
        Assert.Equal("TARJETA", filas(1)("FORCOBRO"))
        Assert.Equal(20000D, CDec(filas(1)("IMPORTE")))
        Assert.Empty(Leer(apertura.DsRecorrerFormasCobroApertura(caja, emp.Codigo, "6/11/2026", turno)))
    End Sub

    <Fact>
    Public Sub EliminarApertura_BorraAperturaYSaldos_YSueltaLosMovimientos()
        Dim caja As Long = NuevaCaja(emp, "A5")
        Dim num As Long = Abrir(emp, caja, turno, "7/11/2026", Saldos(emp, efectivo, "50.000"))
        Dim ingreso As Long = Nuevo("CAJAINGRESOS", "CODINGRESO")
        Ejecutar("INSERT INTO CAJAINGRESOS (CODINGRESO, TIPOINGRESO, CODEMPRESA, NUMCAJA, CODTURNO, NUMAPERTURA, IMPORTE, FECINGRESO) VALUES (@p0, 1, @p1, @p2, @p3, @p4, 10, '7/11/2026')", ingreso, emp.Codigo, caja, turno, num)
        Dim egreso As Long = Nuevo("CAJAEGRESOS", "CODEGRESO")
        Ejecutar("INSERT INTO CAJAEGRESOS (CODEGRESO, CODEMPRESA, NUMCAJA, CODTURNO, NUMAPERTURA, IMPORTE, FECHAMOVIMIENTO) VALUES (@p0, @p1, @p2, @p3, @p4, 5, '7/11/2026')", egreso, emp.Codigo, caja, turno, num)
        Assert.True(apertura.EliminarApertura(caja, "7/11/2026", emp.Sucursal, emp.Usuario, emp.Codigo, turno, 0))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM CAJAAPERTURA WHERE NUMAPERTURA = @p0", num)))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM CAJASALDOAPERTURA WHERE NUMAPERTURA = @p0", num)))
        Assert.True(IsDBNull(Ejecutar("SELECT NUMAPERTURA FROM CAJAINGRESOS WHERE CODINGRESO = @p0", ingreso)))
        Assert.True(IsDBNull(Ejecutar("SELECT NUMAPERTURA FROM CAJAEGRESOS WHERE CODEGRESO = @p0", egreso)))
        Assert.Equal(1, CInt(Ejecutar("SELECT COUNT(*) FROM AUDITORIAMOVIMIENTO WHERE FORMULARIO = 'APERTURA de Caja' AND ELIMINAR = 1 AND FECHA1 = '7/11/2026' AND CODEMPRESA = @p0", emp.Codigo)))
    End Sub

    <Fact>
    Public Sub RealizarApertura_DosCajasALaVez_CadaAperturaConSuNumero()
        Dim caja As Long = NuevaCaja(emp, "A6")
        Dim otra As Long = CLng(Ejecutar("SELECT ULTIMO FROM DETPC WHERE CODEMPRESA = @p0", emp.Codigo)) + 1
        MientrasOtraCajaGuarda(Sub() Assert.True(apertura.RealizarApertura(caja, emp.Cobrador, emp.Usuario, emp.Codigo, "8/11/2026", Saldos(emp, efectivo, "100"), emp.Sucursal, turno)), _
            "UPDATE DETPC SET ULTIMO = @p0 WHERE CODEMPRESA = @p1 INSERT INTO CAJAAPERTURA (NUMAPERTURA) VALUES (@p0)", otra, emp.Codigo)
        Assert.Equal(otra + 1, CLng(Ejecutar("SELECT NUMAPERTURA FROM CAJAAPERTURA WHERE NUMCAJA = @p0", caja)))
    End Sub

    <Fact>
    Public Sub LosTrabajos_NoDejanConexionesAbiertas()
        Dim caja As Long = NuevaCaja(emp, "A7")
        Assert.InRange(ConexionesDejadas(Sub() apertura.RealizarApertura(caja, emp.Cobrador, emp.Usuario, emp.Codigo, "9/11/2026", Saldos(emp, efectivo, "100"), emp.Sucursal, turno)), 0, 2)
        Assert.InRange(ConexionesDejadas(Sub() Leer(apertura.RecorrerCotizacion(CInt(emp.Codigo)))), 0, 2)
        Assert.InRange(ConexionesDejadas(Sub() Leer(apertura.DsRecorrerFormasCobroApertura(caja, emp.Codigo, "9/11/2026", turno))), 0, 2)
        Assert.InRange(ConexionesDejadas(Sub() apertura.DsRecorrerFormasCobroApertura(caja, emp.Codigo, "no es fecha", turno)), 0, 2)
        Assert.InRange(ConexionesDejadas(Sub() apertura.EliminarApertura(caja, "1/11/2026", emp.Sucursal, emp.Usuario, emp.Codigo, turno, 0)), 0, 2)
    End Sub

    <Fact>
    Public Sub RecorrerCotizacion_DaLaUltimaCotizacionDeCadaMoneda()
        Cotizaciones(emp)
        Dim filas = Leer(apertura.RecorrerCotizacion(CInt(emp.Codigo)))
        Assert.Equal(1, filas.Count)
        Assert.Equal("GUARANIES", filas(0)("DESMONEDA"))
        Assert.Equal(7200D, CDec(filas(0)("FACTORCOBRO")))
        Assert.Equal(7300D, CDec(filas(0)("FACTORVENTA")))
        Assert.Equal("09/11/2026", filas(0)("FECHA"))
    End Sub
End Class
