''' <summary>
''' Exercises SentCobranzaCobrador.CobranzaCobrador, which lists a day's collections and moves the
''' confirmed ones into register income. RecorrerCobranzas returns rows summed by collector,
''' currency and form of payment. The caller adds CONFIRMAR and CODTIPOEGRESO columns and passes the
''' table to InsertarCobranzasIngresos. That call writes one CAJAINGRESOS row per confirmed row and
''' links each collection to it in CAJAFACTURASCREDITO, after which those collections drop out of
''' RecorrerCobranzas. The fields provide register K1, cash and cheque forms, a receipt type and an
''' income type for collections.
''' </summary>
Public Class CobranzaCobradorTests
    Private ReadOnly emp As New Empresa
    Private ReadOnly cobranza As New SentCobranzaCobrador.CobranzaCobrador
    Private ReadOnly caja As Long = NuevaCaja(emp, "K1")
    Private ReadOnly efectivo As Long = NuevaFormaCobro(emp, "EFECTIVO")
    Private ReadOnly cheque As Long = NuevaFormaCobro(emp, "CHEQUE")
    Private ReadOnly recibo As Long = NuevoComprobante(emp, "REC", "0")
    Private ReadOnly cobros As Long = NuevoTipoEgreso(emp, "I1", "COBRANZAS", 1, 0)

    ' The day's collections: the company's collector two in cash and one by cheque, another collector one in cash;
    ' and one of another day.
    Private Sub Cobranzas()
        ' OTRO is added first, yet the assertions below list it last.
        Dim otro As Long = Nuevo("COBRADOR", "CODCOBRADOR")
        Ejecutar("INSERT INTO COBRADOR (CODCOBRADOR, NUMCOBRADOR, DESCOBRADOR, CODEMPRESA) VALUES (@p0, 'X', 'OTRO', @p1)", otro, emp.Codigo)
        NuevaCobranza(emp, otro, efectivo, recibo, "0000005", 30000D, "10/11/2026")
        NuevaCobranza(emp, emp.Cobrador, efectivo, recibo, "0000001", 100000D, "10/11/2026")
        NuevaCobranza(emp, emp.Cobrador, efectivo, recibo, "0000002", 50000.5D, "10/11/2026")
        NuevaCobranza(emp, emp.Cobrador, cheque, recibo, "0000003", 250000D, "10/11/2026")
        ' The 11/11 receipt falls outside the 10/11 day and is never listed.
        NuevaCobranza(emp, emp.Cobrador, efectivo, recibo, "0000004", 70000D, "11/11/2026")
    End Sub

    <Fact>
    Public Sub RecorrerCobranzas_SumaPorCobradorMonedaYFormaDelDia()
        Cobranzas()
        Dim dt As DataTable = Tabla(cobranza.RecorrerCobranzas(emp.Codigo, "10/11/2026"))
        ' The company's collector in cash gives 100000 + 50000.5 = 150000.5, in cheque 250000, and
        ' OTRO in cash 30000, making three rows; CODCOBRADOR comes back as a number and
        ' CODFORCOBRO as text.
        Assert.Equal(3, dt.Rows.Count)
        Assert.Equal(CDec(emp.Cobrador), CDec(dt.Rows(0)("CODCOBRADOR")))
        Assert.Equal("COBRADOR " & emp.Cobrador, dt.Rows(0)("DESCOBRADOR"))
        Assert.Equal(CStr(efectivo), dt.Rows(0)("CODFORCOBRO"))
        Assert.Equal("EFECTIVO", dt.Rows(0)("DESFORCOBRO"))
        Assert.Equal(150000.5D, CDec(dt.Rows(0)("TOTALCOBRADO")))
        Assert.Equal("CHEQUE", dt.Rows(1)("DESFORCOBRO"))
        Assert.Equal(250000D, CDec(dt.Rows(1)("TOTALCOBRADO")))
        Assert.Equal("OTRO", dt.Rows(2)("DESCOBRADOR"))
        Assert.Equal(30000D, CDec(dt.Rows(2)("TOTALCOBRADO")))
    End Sub

    <Fact>
    Public Sub InsertarCobranzasIngresos_PasaACajaSoloLasConfirmadas()
        Cobranzas()
        Dim dt As DataTable = Tabla(cobranza.RecorrerCobranzas(emp.Codigo, "10/11/2026"))
        dt.Columns.Add("CONFIRMAR")
        dt.Columns.Add("CODTIPOEGRESO")
        ' Rows are marked with the literal texts "Si" and "No"; the cheque row is left out.
        dt.Rows(0)("CONFIRMAR") = "Si"
        dt.Rows(1)("CONFIRMAR") = "No"
        dt.Rows(2)("CONFIRMAR") = "Si"
        For Each f As DataRow In dt.Rows
            f("CODTIPOEGRESO") = cobros
        Next
        Assert.True(cobranza.InsertarCobranzasIngresos(emp.Codigo, emp.Sucursal, emp.Usuario, "10/11/2026", caja, dt, 1))

        ' The cash row becomes an income of type 1 carrying the fixed observation text.
        Dim ingreso As Long = CLng(Ejecutar("SELECT CODINGRESO FROM CAJAINGRESOS WHERE CODEMPRESA = @p0 AND TIPOINGRESO = 1 AND NUMCAJA = @p1 " & _
            "AND IMPORTE = 150000.5 AND CODFORCOBRO = @p2 AND CODTIPOEGRESO = @p3 AND FECINGRESO = '10/11/2026' AND OBSERVACION = 'COBROS POR COBRADOR CONFIRMADOS'", _
            emp.Codigo, caja, efectivo, cobros))
        ' The next code, ingreso + 1, holds OTRO's 30000, so incomes are numbered in row order and
        ' the row marked "No" gets none.
        Assert.Equal(30000D, CDec(Ejecutar("SELECT IMPORTE FROM CAJAINGRESOS WHERE CODINGRESO = @p0", ingreso + 1)))
        Assert.Equal(2, CInt(Ejecutar("SELECT COUNT(*) FROM CAJAINGRESOS WHERE CODEMPRESA = @p0", emp.Codigo)))
        ' Each collection is linked: the two receipts behind the cash row and the one behind
        ' OTRO's.
        Assert.Equal(2, CInt(Ejecutar("SELECT COUNT(*) FROM CAJAFACTURASCREDITO WHERE CODINGRESO = @p0", ingreso)))
        Assert.Equal(1, CInt(Ejecutar("SELECT COUNT(*) FROM CAJAFACTURASCREDITO WHERE CODINGRESO = @p0", ingreso + 1)))
        Dim pendientes As DataTable = Tabla(cobranza.RecorrerCobranzas(emp.Codigo, "10/11/2026"))
        ' Only the unconfirmed cheque row remains pending.
        Assert.Equal(1, pendientes.Rows.Count)
        Assert.Equal("CHEQUE", pendientes.Rows(0)("DESFORCOBRO"))
    End Sub

    ' Another cashier took the cheque collections meanwhile: that row is left out, the other confirmed rows are kept.
    <Fact>
    Public Sub InsertarCobranzasIngresos_UnaFilaYaTomadaNoDejaFueraLasDemas()
        Cobranzas()
        Dim dt As DataTable = Tabla(cobranza.RecorrerCobranzas(emp.Codigo, "10/11/2026"))
        ' The cheque collections now carry a link (CODINGRESO 0), so their row counts as already
        ' taken.
        Ejecutar("UPDATE CAJAFACTURASCREDITO SET CODINGRESO = 0 WHERE CODCOBRANZA IN (SELECT CODCOBRANZA FROM COBRANZAS WHERE CODEMPRESA = @p0 AND CODFORCOBRO = @p1)", emp.Codigo, cheque)
        ' Expression columns give every row the same "Si" and the same income type.
        dt.Columns.Add("CONFIRMAR", GetType(String), "'Si'")
        dt.Columns.Add("CODTIPOEGRESO", GetType(Long), CStr(cobros))
        Assert.True(cobranza.InsertarCobranzasIngresos(emp.Codigo, emp.Sucursal, emp.Usuario, "10/11/2026", caja, dt, 1))
        ' 150000.5 + 30000 = 180000.5; the cheque's 250000 is not added.
        Assert.Equal(180000.5D, CDec(Ejecutar("SELECT SUM(IMPORTE) FROM CAJAINGRESOS WHERE CODEMPRESA = @p0", emp.Codigo)))
        Assert.Equal(0, Tabla(cobranza.RecorrerCobranzas(emp.Codigo, "10/11/2026")).Rows.Count)
    End Sub

    ' A collection in another currency than its invoice's is found by the currency it was collected in.
    <Fact>
    Public Sub InsertarCobranzasIngresos_EnlazaLaCobranzaPorSuMonedaDeCobro()
        Dim dolar As Long = Nuevo("MONEDA", "CODMONEDA")
        Ejecutar("INSERT INTO MONEDA (CODMONEDA, DESMONEDA, CODEMPRESA) VALUES (@p0, 'DOLARES', @p1)", dolar, emp.Codigo)
        Dim cod As Long = NuevaCobranza(emp, emp.Cobrador, efectivo, recibo, "0000001", 100D, "10/11/2026")
        ' The collection is moved to dollars, and the income it is linked to must carry the dollar
        ' code.
        Ejecutar("UPDATE COBRANZAS SET CODMONEDA = @p0 WHERE CODCOBRANZA = @p1", dolar, cod)
        TomarCobranzas(emp, "10/11/2026", caja, cobros, 1)
        Assert.Equal(CDec(dolar), CDec(Ejecutar("SELECT I.CODMONEDA FROM CAJAFACTURASCREDITO F JOIN CAJAINGRESOS I ON I.CODINGRESO = F.CODINGRESO WHERE F.CODCOBRANZA = @p0", cod)))
    End Sub

    ' The lookup of the second row fails (its collector is no code): nothing is kept and the call says so.
    <Fact>
    Public Sub InsertarCobranzasIngresos_SiFallaLaBusquedaDeUnaFila_NoGuardaNada()
        Cobranzas()
        ' Amounts are text with dot thousands and a comma decimal, and the second row has the
        ' collector "X".
        Dim dt As DataTable = Tabla("CONFIRMAR,CODTIPOEGRESO,CODCOBRADOR,CODMONEDA,CODFORCOBRO,COTIZACION1,COTIZACION2,TOTALCOBRADO",
            New Object() {"Si", cobros, CStr(emp.Cobrador), emp.Moneda, CStr(efectivo), "1", "1", "150.000,5"},
            New Object() {"Si", cobros, "X", emp.Moneda, CStr(cheque), "1", "1", "250.000"})
        ' The whole call fails: even the first row's income is not kept, and all three rows stay
        ' pending.
        Assert.False(cobranza.InsertarCobranzasIngresos(emp.Codigo, emp.Sucursal, emp.Usuario, "10/11/2026", caja, dt, 1))
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM CAJAINGRESOS WHERE CODEMPRESA = @p0", emp.Codigo)))
        Assert.Equal(3, Tabla(cobranza.RecorrerCobranzas(emp.Codigo, "10/11/2026")).Rows.Count)
    End Sub

    ' Another till records an income meanwhile: the confirmation waits for it and takes the following code.
    <Fact>
    Public Sub InsertarCobranzasIngresos_ConOtraCajaGuardando_TomaElCodigoSiguiente()
        Cobranzas()
        Dim otro As Long = Nuevo("CAJAINGRESOS", "CODINGRESO")
        ' otro is inserted by another session during the taking, so the company's first income
        ' must be otro + 1.
        MientrasOtraCajaGuarda(Sub() TomarCobranzas(emp, "10/11/2026", caja, cobros, 1), "INSERT INTO CAJAINGRESOS (CODINGRESO, CODEMPRESA) VALUES (@p0, 0)", otro)
        Assert.Equal(otro + 1, CLng(Ejecutar("SELECT MIN(CODINGRESO) FROM CAJAINGRESOS WHERE CODEMPRESA = @p0", emp.Codigo)))
    End Sub

    ' Amounts and rates read back from RecorrerCobranzas keep their decimals whatever the machine's culture.
    <Fact>
    Public Sub InsertarCobranzasIngresos_EnOtraCultura_GuardaLosDecimales()
        Cobranzas()
        ' Run under en-US, the stored amount must still be 150000.5 and the rate 1.
        EnCultura(New Globalization.CultureInfo("en-US"), Sub() TomarCobranzas(emp, "10/11/2026", caja, cobros, 1))
        Assert.Equal(1, CInt(Ejecutar("SELECT COUNT(*) FROM CAJAINGRESOS WHERE CODEMPRESA = @p0 AND IMPORTE = 150000.5 AND COTIZACION1 = 1", emp.Codigo)))
    End Sub

    <Fact>
    Public Sub RecorrerEInsertar_NoDejanConexionesAbiertas()
        Assert.InRange(ConexionesDejadas(Sub()
                                             Tabla(cobranza.RecorrerCobranzas(emp.Codigo, "10/11/2026"))
                                             ' Tabla("CONFIRMAR") gives a table with that column
                                             ' alone and no rows.
                                             cobranza.InsertarCobranzasIngresos(emp.Codigo, emp.Sucursal, emp.Usuario, "10/11/2026", caja, Tabla("CONFIRMAR"), 1)
                                         End Sub), 0, 2)
    End Sub
End Class
