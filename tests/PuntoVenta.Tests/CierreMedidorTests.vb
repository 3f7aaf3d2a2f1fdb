''' <summary>
''' Exercises SentCierreMedidor.CierreMedidor, the closing of a register's meter readings. The
''' fields set up a shift, register M1 and two active meters. Cerrar saves a closing from Lecturas
''' rows and returns its number, and Lectura reads one column of a saved reading from
''' CAJASALDOMEDIDOR. The tests cover the saved header and readings, modification that takes the
''' initial reading from the closing before, numbering under a concurrent insert, connection
''' release, closing checks, listing, deletion and exchange rates.
''' </summary>
Public Class CierreMedidorTests
    Private ReadOnly emp As New Empresa
    Private ReadOnly cierre As New SentCierreMedidor.CierreMedidor
    ''' <summary>
    ''' Field initializers run in order before the constructor body, so emp, declared first, is
    ''' ready when the shift and register are built from it.
    ''' </summary>
    Private ReadOnly turno As Long = NuevoTurno(emp, "3", "NOCHE")
    Private ReadOnly caja As Long = NuevaCaja(emp, "M1")
    Private ReadOnly picoA As Long = NuevoMedidor("PICO A")
    Private ReadOnly picoB As Long = NuevoMedidor("PICO B")

    Sub New()
        ' Gives the company's currency the short name GS, which the MONEDA column of
        ' DsRecorrerFormasCobroCierre is expected to show.
        Ejecutar("UPDATE MONEDA SET NUMMONEDA = 'GS' WHERE CODMONEDA = @p0", emp.Moneda)
    End Sub

    Private Function NuevoMedidor(ByVal nombre As String) As Long
        Dim cod As Long = Nuevo("MEDIDORES", "CODMEDIDOR")
        ' The meters are tied to no product, and NUMMEDIDOR is the code as text.
        Ejecutar("INSERT INTO MEDIDORES (CODMEDIDOR, NUMMEDIDOR, DESMEDIDOR, ACTIVO) VALUES (@p0, @p1, @p2, 1)", cod, CStr(cod), nombre)
        Return cod
    End Function

    Private Function Cerrar(ByVal fecha As String, ByVal lecturas As DataTable) As Long
        Assert.True(cierre.RealizarCierre(caja, emp.Cobrador, emp.Usuario, emp.Codigo, fecha, lecturas, emp.Sucursal, turno))
        ' The lookup assumes one meter closing per register and date.
        Return CLng(Ejecutar("SELECT NUMCIERRE FROM CAJACIERREMEDIDOR WHERE NUMCAJA = @p0 AND FECCIERRE = CAST(@p1 AS DATETIME)", caja, fecha))
    End Function

    Private Function Lectura(ByVal num As Long, ByVal medidor As Long, ByVal columna As String) As Decimal
        Return CDec(Ejecutar("SELECT " & columna & " FROM CAJASALDOMEDIDOR WHERE NUMCIERRE = @p0 AND CODMEDIDOR = @p1", num, medidor))
    End Function

    <Fact>
    Public Sub RealizarCierre_GuardaCabeceraYUnaLecturaPorMedidor()
        ' Readings are typed with dot thousands and a comma decimal: "12.345,678" → 12345.678 and
        ' "0,5" → 0.5.
        Dim num As Long = Cerrar("12/11/2026", Lecturas(emp, picoA, "12.345,678", "0,5", picoB, "1.000", "0"))
        ' Meter closings keep no opening date.
        Assert.True(IsDBNull(Ejecutar("SELECT FECAPERTURA FROM CAJACIERREMEDIDOR WHERE NUMCIERRE = @p0 AND CODTURNO = @p1 AND CODEMPRESA = @p2", num, turno, emp.Codigo)))
        Assert.Equal(12345.678D, Lectura(num, picoA, "SALDOCIERRE"))
        Assert.Equal(0.5D, Lectura(num, picoA, "CANTIDADPURGA"))
        ' With no earlier closing, the initial reading is 0.
        Assert.Equal(0D, Lectura(num, picoA, "SALDOINICIAL"))
        Assert.Equal(1000D, Lectura(num, picoB, "SALDOCIERRE"))
        Assert.Equal(2, CInt(Ejecutar("SELECT COUNT(*) FROM CAJASALDOMEDIDOR WHERE NUMCIERRE = @p0", num)))
        ' The insert is audited under 'Cierre de Caja Medidor', while modification and deletion
        ' below are audited under 'Cierre de Medidores'.
        Assert.Equal("GUARANIES", Ejecutar("SELECT MONEDA FROM AUDITORIAMOVIMIENTO WHERE FORMULARIO = 'Cierre de Caja Medidor' AND INSERTAR = 1 AND CODEMPRESA = @p0 AND NUMERO = @p1", emp.Codigo, " Cierre Nro.: " & num))
    End Sub

    <Fact>
    Public Sub RealizarModificacionCierre_TomaLaLecturaInicialDelCierreAnterior()
        Cerrar("13/11/2026", Lecturas(emp, picoA, "1.000", "0"))
        Dim num As Long = Cerrar("14/11/2026", Lecturas(emp, picoA, "1.500", "0", picoB, "300", "0"))
        ' Only meter A is passed, so A's reading is replaced and B's disappears: the closing's
        ' readings are swapped for the given set.
        Assert.True(cierre.RealizarModificacionCierre(caja, "14/11/2026", emp.Sucursal, emp.Usuario, emp.Codigo, turno, num, Lecturas(emp, picoA, "1.600,5", "2")))
        ' The initial reading of 1000 is A's reading from the 13/11 closing.
        Assert.Equal(1000D, Lectura(num, picoA, "SALDOINICIAL"))
        Assert.Equal(1600.5D, Lectura(num, picoA, "SALDOCIERRE"))
        Assert.Equal(2D, Lectura(num, picoA, "CANTIDADPURGA"))
        Assert.Equal(1, CInt(Ejecutar("SELECT COUNT(*) FROM CAJASALDOMEDIDOR WHERE NUMCIERRE = @p0", num)))
        ' The audit stores the new reading as text with a dot, "1600.5".
        Assert.Equal(1, CInt(Ejecutar("SELECT COUNT(*) FROM AUDITORIAMOVIMIENTO WHERE FORMULARIO = 'Cierre de Medidores' AND MODIFICAR = 1 AND IMPORTE = '1600.5' AND CODEMPRESA = @p0", emp.Codigo)))
    End Sub

    <Fact>
    Public Sub RealizarModificacionCierre_DeUnCierreQueNoEsElUltimo_TomaLaLecturaDelAnterior()
        Cerrar("1/11/2026", Lecturas(emp, picoA, "1.000", "0"))
        Dim num As Long = Cerrar("2/11/2026", Lecturas(emp, picoA, "1.500", "0"))
        Cerrar("3/11/2026", Lecturas(emp, picoA, "2.000", "0"))
        ' Modifying the middle closing takes 1000 from 1/11, not 2000 from the later 3/11, because
        ' the initial reading comes from the closing before that date rather than from the latest
        ' one.
        Assert.True(cierre.RealizarModificacionCierre(caja, "2/11/2026", emp.Sucursal, emp.Usuario, emp.Codigo, turno, num, Lecturas(emp, picoA, "1.600", "0")))
        Assert.Equal(1000D, Lectura(num, picoA, "SALDOINICIAL"))
    End Sub

    <Fact>
    Public Sub RealizarCierre_DosCajasALaVez_CadaCierreConSuNumero()
        ' otro is taken by a concurrent insert, so the closing must take otro + 1.
        Dim otro As Long = Nuevo("CAJACIERREMEDIDOR", "NUMCIERRE")
        MientrasOtraCajaGuarda(Sub() Assert.True(cierre.RealizarCierre(caja, emp.Cobrador, emp.Usuario, emp.Codigo, "4/11/2026", Lecturas(emp, picoA, "10", "0"), emp.Sucursal, turno)), _
            "INSERT INTO CAJACIERREMEDIDOR (NUMCIERRE) VALUES (@p0)", otro)
        Assert.Equal(otro + 1, CLng(Ejecutar("SELECT NUMCIERRE FROM CAJACIERREMEDIDOR WHERE NUMCAJA = @p0", caja)))
    End Sub

    <Fact>
    Public Sub LosTrabajos_NoDejanConexionesAbiertas()
        Dim num As Long = Cerrar("5/11/2026", Lecturas(emp, picoA, "10", "0"))
        ' Each job, including a failing lookup with "no es fecha", may leave at most 2 connections
        ' as counted by ConexionesDejadas.
        Assert.InRange(ConexionesDejadas(Sub() cierre.RealizarCierre(caja, emp.Cobrador, emp.Usuario, emp.Codigo, "6/11/2026", Lecturas(emp, picoA, "20", "0"), emp.Sucursal, turno)), 0, 2)
        Assert.InRange(ConexionesDejadas(Sub() cierre.RealizarModificacionCierre(caja, "5/11/2026", emp.Sucursal, emp.Usuario, emp.Codigo, turno, num, Lecturas(emp, picoA, "15", "0"))), 0, 2)
        Assert.InRange(ConexionesDejadas(Sub() Leer(cierre.RecorrerCotizacion(CInt(emp.Codigo)))), 0, 2)
        Assert.InRange(ConexionesDejadas(Sub() Leer(cierre.DsRecorrerFormasCobroCierre(caja, emp.Codigo, "5/11/2026", turno))), 0, 2)
        Assert.InRange(ConexionesDejadas(Sub() cierre.DsRecorrerFormasCobroCierre(caja, emp.Codigo, "no es fecha", turno)), 0, 2)
        Assert.InRange(ConexionesDejadas(Sub() cierre.EliminarCierre(caja, "5/11/2026", emp.Sucursal, emp.Usuario, emp.Codigo, turno, num)), 0, 2)
    End Sub

    <Fact>
    Public Sub VerificarCierre_ComparaConElUltimoCierre_YVerificarCierreFechaConEseDia()
        Assert.False(cierre.VerificarCierre(caja, emp.Codigo, "15/11/2026", "<=", turno))
        Cerrar("15/11/2026", Lecturas(emp, picoA, "10", "0"))
        ' 15 <= 15 holds and 16 <= 15 does not, so the operator compares the given date with the
        ' date of the last closing.
        Assert.True(cierre.VerificarCierre(caja, emp.Codigo, "15/11/2026", "<=", turno))
        Assert.False(cierre.VerificarCierre(caja, emp.Codigo, "16/11/2026", "<=", turno))
        Assert.True(cierre.VerificarCierreFecha(caja, emp.Codigo, "15/11/2026", "", turno))
        Assert.False(cierre.VerificarCierreFecha(caja, emp.Codigo, "16/11/2026", "", turno))
    End Sub

    <Fact>
    Public Sub DsRecorrerFormasCobroCierre_DevuelveLasLecturasDeEseDia()
        Dim num As Long = Cerrar("17/11/2026", Lecturas(emp, picoA, "2.500,25", "1,5"))
        ' CANTIDAD is the closing reading and PURGA the purge, with the meter given by its
        ' description.
        Dim filas = Leer(cierre.DsRecorrerFormasCobroCierre(caja, emp.Codigo, "17/11/2026", turno))
        Assert.Equal(1, filas.Count)
        Assert.Equal("PICO A", filas(0)("MEDIDOR"))
        Assert.Equal("GS", filas(0)("MONEDA"))
        Assert.Equal(2500.25D, CDec(filas(0)("CANTIDAD")))
        Assert.Equal(1.5D, CDec(filas(0)("PURGA")))
        Assert.Equal(num, CLng(filas(0)("NUMCIERRE")))
    End Sub

    <Fact>
    Public Sub EliminarCierre_BorraSoloElCierreDeEseDia()
        Dim queda As Long = Cerrar("18/11/2026", Lecturas(emp, picoA, "10", "0"))
        Dim num As Long = Cerrar("19/11/2026", Lecturas(emp, picoA, "20", "0", picoB, "5", "0"))
        ' Only the 19/11 closing and its two readings are removed; the 18/11 reading stays.
        Assert.True(cierre.EliminarCierre(caja, "19/11/2026", emp.Sucursal, emp.Usuario, emp.Codigo, turno, num))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM CAJACIERREMEDIDOR WHERE NUMCIERRE = @p0", num)))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM CAJASALDOMEDIDOR WHERE NUMCIERRE = @p0", num)))
        Assert.Equal(1, CInt(Ejecutar("SELECT COUNT(*) FROM CAJASALDOMEDIDOR WHERE NUMCIERRE = @p0", queda)))
        Assert.Equal(1, CInt(Ejecutar("SELECT COUNT(*) FROM AUDITORIAMOVIMIENTO WHERE FORMULARIO = 'Cierre de Medidores' AND ELIMINAR = 1 AND FECHA1 = '19/11/2026' AND CODEMPRESA = @p0", emp.Codigo)))
    End Sub

    <Fact>
    Public Sub RecorrerCotizacion_DaLaUltimaCotizacionDeCadaMoneda()
        ' The 5/10 rate is inserted first, yet it is the one returned: the latest date wins, not
        ' the latest insert.
        Ejecutar("INSERT INTO COTIZACION (CODEMPRESA, CODMONEDA, FECHAMOVIMIENTO, FACTORCOBRO, FACTORVENTA) VALUES (@p0, @p1, '5/10/2026', 7000, 7100)", emp.Codigo, emp.Moneda)
        Ejecutar("INSERT INTO COTIZACION (CODEMPRESA, CODMONEDA, FECHAMOVIMIENTO, FACTORCOBRO, FACTORVENTA) VALUES (@p0, @p1, '4/10/2026', 7200, 7300)", emp.Codigo, emp.Moneda)
        Dim filas = Leer(cierre.RecorrerCotizacion(CInt(emp.Codigo)))
        Assert.Equal(1, filas.Count)
        Assert.Equal(7000D, CDec(filas(0)("FACTORCOBRO")))
        ' The date comes back as zero-padded text.
        Assert.Equal("05/10/2026", filas(0)("FECHA"))
    End Sub
End Class
