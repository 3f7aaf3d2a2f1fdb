' What the report tests share: an Informes of one company, master rows, and the Detalle columns read back.
' A class, not a module, so its names never clash with other tests' helpers; the report tests inherit it.
Public MustInherit Class InformesDatos
    ''' <summary>
    ''' Tests then expect empDescripcion, "EMPRESA " plus the company code, back as Cabecera Campo1.
    ''' </summary>
    Friend Shared Function NuevoInforme(ByVal emp As Empresa) As TalnoTec.Informes
        Dim inf As New TalnoTec.Informes
        inf.empCodigo = emp.Codigo
        inf.empDescripcion = "EMPRESA " & emp.Codigo
        Return inf
    End Function

    ' The given columns of each Detalle row, joined by a space (a null column as "").
    Friend Shared Function Campos(ByVal ds As DataSet, ByVal ParamArray columnas() As String) As String()
        ' Rows come in the order the Detalle table holds them, so any assertion on the returned
        ' array also checks the report's row order. A DBNull column still takes its place in the
        ' join, so columns "X", null, "Y" give "X  Y" with two spaces.
        Return ds.Tables("Detalle").Rows.Cast(Of DataRow).Select(
            Function(f) String.Join(" ", columnas.Select(Function(c) If(IsDBNull(f(c)), "", CStr(f(c)))))).ToArray()
    End Function

    ' The given numeric column of each Detalle row (a null one as 0).
    Friend Shared Function Numeros(ByVal ds As DataSet, ByVal columna As String) As Decimal()
        ' CDec reads each value, so the column must hold something convertible to Decimal.
        Return ds.Tables("Detalle").Rows.Cast(Of DataRow).Select(Function(f) If(IsDBNull(f(columna)), 0D, CDec(f(columna)))).ToArray()
    End Function

    ' Inserts a row whose first value (@p0) is the table's next code, and returns that code.
    Friend Shared Function NuevoCodigo(ByVal tabla As String, ByVal campo As String, ByVal sql As String, ByVal ParamArray valores() As Object) As Long
        ' The code is taken before the insert so that it can be bound as the statement's first
        ' parameter and also returned.
        Dim codigo As Long = Nuevo(tabla, campo)
        ' The code is put in front of the caller's values, so valores(0) binds to @p1, valores(1)
        ' to @p2, and so on; the SQL must number its parameters in that order.
        Ejecutar(sql, New Object() {codigo}.Concat(valores).ToArray())
        Return codigo
    End Function

    Friend Shared Function NuevaCuenta(ByVal emp As Empresa, ByVal numero As String, ByVal descripcion As String) As Long
        Return NuevoCodigo("PLANCUENTAS", "CODPLANCUENTA", "INSERT INTO PLANCUENTAS (CODPLANCUENTA, CODEMPRESA, NUMPLANCUENTA, DESPLANCUENTA) VALUES (@p0, @p1, @p2, @p3)",
                           emp.Codigo, numero, descripcion)
    End Function

    Friend Shared Function NuevaMoneda(ByVal emp As Empresa, ByVal numero As String, ByVal descripcion As String, ByVal simbolo As String, ByVal decimales As Integer, ByVal prioridad As Integer) As Long
        Return NuevoCodigo("MONEDA", "CODMONEDA", "INSERT INTO MONEDA (CODMONEDA, CODEMPRESA, NUMMONEDA, DESMONEDA, SIMBOLO, DECIMALES, PRIORIDAD) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                           emp.Codigo, numero, descripcion, simbolo, decimales, prioridad)
    End Function
End Class

' One company's registers for a day, with the master rows they need; openings, income, expenses,
' payments of cash invoices and closings go through the project's own classes.
Friend Class DiaCaja
    Inherits InformesDatos
    ''' <summary>
    ''' Dia lies inside the EnRango bounds, and OtroDia lies past their end, so rows dated OtroDia
    ''' are the ones the date conditions must leave out.
    ''' </summary>
    Friend Const Dia As String = "10/11/2026"
    Friend Const OtroDia As String = "20/11/2026"
    ''' <summary>
    ''' Begins and ends with a space so it can be appended straight after a column name, as in
    ''' "CI.FECINGRESO" &amp; EnRango; CONVERT style 103 reads the strings as day/month/year.
    ''' </summary>
    Friend Const EnRango As String = " BETWEEN CONVERT(DATETIME, '01/11/2026', 103) AND CONVERT(DATETIME, '15/11/2026', 103) "
    ''' <summary>
    ''' Its Codigo, Moneda, Usuario, Cobrador and Sucursal are the values every insert and report
    ''' call below uses.
    ''' </summary>
    Friend ReadOnly emp As New Empresa
    ''' <summary>
    ''' Filled by the constructor with the codes of the master rows it creates; Cobrar compares form
    ''' codes against Che and Tar.
    ''' </summary>
    Friend Turno, Dolar, Efe, Che, Tar, Concepto, Gasto, Cliente, Factura, Banco, Estado, Visa As Long
    ' The currency and rate of the register's payments (Cobrar): guaraníes at 1 unless a test sets them.
    Friend MonedaCobro As Long, CotizacionCobro As String = "1"

    ''' <summary>
    ''' The order matters: the base currency and the cobrador are set up first, and Factura is read
    ''' back only after TipoComprobante.Insertar has created the row.
    ''' </summary>
    Sub New()
        ' This is why the reports print "GS" for the company's own currency, with no decimals.
        Ejecutar("UPDATE MONEDA SET NUMMONEDA = 'GS', DECIMALES = 0 WHERE CODMONEDA = @p0", emp.Moneda)
        ' Ties the company's cobrador to its user.
        Ejecutar("UPDATE COBRADOR SET USUARIO = @p0 WHERE CODCOBRADOR = @p1", emp.Usuario, emp.Cobrador)
        NumeracionApertura(emp)
        Dolar = NuevaMoneda(emp, "US", "DOLARES", "US$", 1, 0)
        Turno = NuevoTurno(emp, "1", "MAÑANA")
        Efe = NuevaFormaCobro(emp, "EFE", "EFECTIVO")
        Che = NuevaFormaCobro(emp, "CHE", "CHEQUE")
        Tar = NuevaFormaCobro(emp, "TAR", "TARJETA")
        ' Concepto (I1) is the type Ingresar records and Gasto (E1) is the one Egresar records;
        ' the reports show them as "I1 ALQUILER COBRADO" and "E1 LIMPIEZA".
        Concepto = NuevoTipoEgreso(emp, "I1", "ALQUILER COBRADO", 1, 0)
        Gasto = NuevoTipoEgreso(emp, "E1", "LIMPIEZA", 0, 0)
        ' The only client; the reports show it as CL1, PEREZ and ANA in several arrangements.
        Cliente = NuevoCodigo("CLIENTES", "CODCLIENTE", "INSERT INTO CLIENTES (CODCLIENTE, CODEMPRESA, NUMCLIENTE, APELLIDO, NOMBRE) VALUES (@p0, @p1, 'CL1', 'PEREZ', 'ANA')", emp.Codigo)
        Banco = NuevoCodigo("BANCO", "CODBANCO", "INSERT INTO BANCO (CODBANCO, NUMBANCO, DESBANCO) VALUES (@p0, 'B1', 'BANCO UNO')")
        Estado = NuevoCodigo("ESTADOCHEQUE", "CODESTADO", "INSERT INTO ESTADOCHEQUE (CODESTADO, CODEMPRESA, NUMESTADO, DESESTADO) VALUES (@p0, @p1, '1', 'EN CARTERA')", emp.Codigo)
        ' Insertar reports success as a Boolean, so Assert.True stops the test during setup if the
        ' voucher type is not created.
        Assert.True(New SentTipoComprobante.TipoComprobante().Insertar("FC", "FACTURA", "0", "1", "1", "0", "0", "0", "0", "0", "0", "0", "", emp.Usuario, emp.Codigo, "0", 0))
        ' Insertar does not return the new code, so it is read back by the company and the number
        ' "FC".
        Factura = CLng(Ejecutar("SELECT CODCOMPROBANTE FROM TIPOCOMPROBANTE WHERE CODEMPRESA = @p0 AND NUMTIPOCOMPRO = 'FC'", emp.Codigo))
        ' Unlike the voucher type, this Insertar returns the card type's code directly.
        Visa = New SentTipoTarjeta.TipoTarjeta().Insertar(0, CInt(emp.Usuario), CStr(emp.Codigo), "VI", "VISA", "0", "0", "0", "0", "0")
    End Sub

    ''' <summary>
    ''' Each call gives a new Informes, so a test can run a second report, as the cheques test does,
    ''' without reusing the first object.
    ''' </summary>
    Function Informe() As TalnoTec.Informes
        Return NuevoInforme(emp)
    End Function

    ' Opens the register with 50.000 in cash; returns NUMAPERTURA.
    Function Abrir(ByVal numCaja As Long, ByVal fecha As String) As Long
        ' The opening balance is 50.000 in cash; amount strings here use "." as the thousands
        ' separator.
        Return CajasDePrueba.Abrir(emp, numCaja, Turno, fecha, Saldos(emp, Efe, "50.000"))
    End Function

    ' Returns NUMCIERRE.
    Function Cerrar(ByVal numCaja As Long, ByVal fecha As String, ByVal apertura As Long, ByVal importe As String) As Long
        ' Assert.True fails the test if RealizarCierre returns False, before any number is read
        ' back.
        Assert.True(New SentCierreCaja.CierreCaja().RealizarCierre(numCaja, emp.Cobrador, emp.Usuario, emp.Codigo, fecha, Saldos(emp, Efe, importe), emp.Sucursal, Turno, apertura))
        ' Takes the highest closing number of the register, which is the one just made as long as
        ' numbers grow.
        Return CLng(Ejecutar("SELECT MAX(NUMCIERRE) FROM CAJACIERRE WHERE NUMCAJA = @p0", numCaja))
    End Function

    Sub Ingresar(ByVal numCaja As Long, ByVal fecha As String, ByVal importe As String, Optional ByVal moneda As Long = 0, Optional ByVal cotizacion As String = "1")
        ' A moneda of 0 means the company's currency. The same cotizacion fills both rate
        ' arguments, and the income is always in cash (Efe) on the test shift.
        Assert.True(New SentIngresos.Ingresos().Insertar(Concepto, fecha, If(moneda = 0, emp.Moneda, moneda), cotizacion, cotizacion, importe, numCaja, emp.Sucursal, "ALQUILER", emp.Usuario, emp.Codigo, Efe, Turno))
    End Sub

    Sub Egresar(ByVal numCaja As Long, ByVal fecha As String, ByVal importe As String)
        ' Expenses are always in the company's currency at rate 1 and in cash.
        Assert.True(New SentEgresos.Egresos().Insertar(Gasto, 0, 0, numCaja, importe, emp.Moneda, "1", "1", fecha, "ESCOBAS", emp.Usuario, emp.Codigo, Efe, Turno))
    End Sub

    ' A sale, as a plain row (the sales job has its own tests): modalidad 0 cash, 1 credit; estado 1 cancelled.
    Function Vender(ByVal numCaja As Long, ByVal fecha As String, ByVal total As Decimal, Optional ByVal modalidad As Integer = 0, Optional ByVal estado As Integer = 0,
                    Optional ByVal moneda As Long = 0, Optional ByVal cotizacion As Decimal = 1, Optional ByVal descuento As Decimal = 0) As Long
        ' Parameter map: @p9 fills both COTIZACION columns, TOTALGRAVADA is total + descuento, and
        ' the exempt and VAT totals are fixed at 0. For example, total 100000 with descuento 10000
        ' stores 110000 gravada and 10000 discount. NUMAPERTURA is the register's highest opening,
        ' and MAX over no rows gives NULL, so a sale is linked to an opening only when Abrir ran
        ' before it.
        Dim codigo As Long = Nuevo("VENTAS", "CODVENTA")
        Ejecutar("INSERT INTO VENTAS (CODVENTA, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMVENTA, FECHAVENTA, CODCLIENTE, CODUSUARIO, CODMONEDA, COTIZACION1, COTIZACION2, " &
                 "MODALIDADPAGO, ESTADO, TOTALEXENTA, TOTALGRAVADA, TOTALIVA, TOTALDESCUENTO, NUMCAJA, CODTURNO, NUMAPERTURA) VALUES (@p0, @p1, @p2, @p3, @p4, CONVERT(DATETIME, @p5, 103), " &
                 "@p6, @p7, @p8, @p9, @p9, @p10, @p11, 0, @p12, 0, @p13, @p14, @p15, (SELECT MAX(NUMAPERTURA) FROM CAJAAPERTURA WHERE NUMCAJA = @p14))",
                 codigo, emp.Codigo, emp.Sucursal, Factura, "001-001-" & codigo, fecha, Cliente, emp.Usuario, If(moneda = 0, emp.Moneda, moneda), cotizacion,
                 modalidad, estado, total + descuento, descuento, numCaja, Turno)
        ' NUMVENTA was built as "001-001-" & codigo, which tests rebuild to find a sale in a
        ' report.
        Return codigo
    End Function

    ' Takes payment of a sale at the register (CobroFacturas), in MonedaCobro with the given change. Each forma is
    ' {CodForCobro, CodMoneda, Cotizacion, Importe} and, for a cheque, {.., Numero, Vencimiento}. Returns CODINGRESO.
    Function Cobrar(ByVal numCaja As Long, ByVal fecha As String, ByVal venta As Long, ByVal vuelto As String, ByVal ParamArray formas()() As Object) As Long
        ' Five tables go to CobroFacturas: the invoices, the payment forms, and the cheque, card
        ' and note details. Linea ties each detail row to its form row.
        Dim facturas As New DataTable, forma As New DataTable, cheque As New DataTable, tarjeta As New DataTable, nota As New DataTable
        ' A single invoice is paid per call.
        facturas.Columns.Add("CodVenta")
        facturas.Rows.Add(venta)
        forma.Columns.Add("Linea", GetType(Integer))
        For Each c As String In {"CodForCobro", "CodMoneda", "Cotizacion1", "Cotizacion2", "ImporteFormaCobro"}
            forma.Columns.Add(c)
        Next
        ' With Linea as the primary key, adding two form rows with the same line throws.
        forma.PrimaryKey = {forma.Columns("Linea")}
        For Each c As String In {"Linea", "CodBanco", "CodEstado", "Numero", "Vencimiento", "Librador"}
            cheque.Columns.Add(c)
        Next
        For Each c As String In {"Linea", "CodTarjeta", "Numero"}
            tarjeta.Columns.Add(c)
        Next
        ' nota gets its columns but no rows in this helper.
        nota.Columns.Add("Linea")
        nota.Columns.Add("Numero")
        ' Lines are numbered from 1. For example, {Che, Dolar, "7.000", "100", "222", vencimiento}
        ' adds form row (1, Che, Dolar, "7.000", "7.000", "100") and cheque row (1, Banco, Estado,
        ' "222", vencimiento, "JUAN LIBRADOR").
        For i As Integer = 0 To formas.Length - 1
            Dim f As Object() = formas(i)
            ' f(2) fills both Cotizacion1 and Cotizacion2.
            forma.Rows.Add(i + 1, f(0), f(1), f(2), f(2), f(3))
            ' A cheque form needs six elements, because f(4) and f(5) are read only in this case.
            If CLng(f(0)) = Che Then cheque.Rows.Add(i + 1, Banco, Estado, f(4), f(5), "JUAN LIBRADOR")
            ' Every card form is recorded as Visa with the number "4111".
            If CLng(f(0)) = Tar Then tarjeta.Rows.Add(i + 1, Visa, "4111")
        Next
        ' vuelto is the change handed back, passed as given; the income's currency and rates come
        ' from MonedaCobro and CotizacionCobro.
        Assert.True(New SentCobroFacturas.CobroFacturas().Insertar(fecha, If(MonedaCobro = 0, emp.Moneda, MonedaCobro), CotizacionCobro, CotizacionCobro, vuelto, facturas, forma, cheque, tarjeta, nota, numCaja, emp.Sucursal, emp.Usuario, emp.Codigo, Turno))
        ' As in Cerrar, the highest code of the register is taken to be the income just recorded.
        Return CLng(Ejecutar("SELECT MAX(CODINGRESO) FROM CAJAINGRESOS WHERE NUMCAJA = @p0", numCaja))
    End Function

    ''' <summary>
    ''' Builds a form in the company's currency at rate 1, in the {CodForCobro, CodMoneda,
    ''' Cotizacion, Importe} shape Cobrar expects.
    ''' </summary>
    Function Gs(ByVal forma As Long, ByVal importe As String) As Object()
        Return {forma, emp.Moneda, "1", importe}
    End Function
End Class

' Cash-register reports (TalnoTec Informes) on a day of registers 1 and 2, with register 3 and another day outside
' the range the caller's conditions ask for.
Public Class InformesCajaTests
    Inherits InformesDatos
    ''' <summary>
    ''' xUnit builds a new instance of the test class for each test, so every test runs the DiaCaja
    ''' constructor and gets its own master rows.
    ''' </summary>
    Private ReadOnly d As New DiaCaja
    ''' <summary>
    ''' Field initializers run in order, so d already exists when Informe is called here.
    ''' </summary>
    Private ReadOnly inf As TalnoTec.Informes = d.Informe()
    Private Const Dia As String = DiaCaja.Dia, OtroDia As String = DiaCaja.OtroDia, EnRango As String = DiaCaja.EnRango

    <Fact>
    Public Sub InfCajaChequesRecibidos_ChequesQueVencenEnElRango()
        ' All three cheques are received on Dia, and the filter is on the due date (CR.FECHAVCTO).
        ' The first two fall due inside the range, one of them in dollars, and the third falls due
        ' after the range ends, so only two rows are expected.
        Dim c1 As Long = NuevaCaja(d.emp, "1")
        d.Cobrar(c1, Dia, d.Vender(c1, Dia, 300000), "0", {d.Che, d.emp.Moneda, "1", "300.000", "111", "12/11/2026"})
        d.Cobrar(c1, Dia, d.Vender(c1, Dia, 700000), "0", {d.Che, d.Dolar, "7.000", "100", "222", "14/11/2026"})
        d.Cobrar(c1, Dia, d.Vender(c1, Dia, 50000), "0", {d.Che, d.emp.Moneda, "1", "50.000", "333", "15/12/2026"})

        ' The condition string is the only filter that narrows the rows here; the arguments after
        ' it choose the ordering, "vencimiento" on CR.FECHAVCTO.
        Dim ds As DataSet = inf.InfCajaChequesRecibidos("", "", "", "", "", "", "", "", "01/11/2026", "15/11/2026", "", "", "", "", "", "", "", "", "", "", "", "",
            d.emp.Moneda, "GS", "GUARANIES", 1D, 0, " AND CR.FECHAVCTO" & EnRango, "", "vencimiento", "", "CR.FECHAVCTO", "", "", "MAÑANA", "MAÑANA")
        Assert.Equal({"111 12/11/2026 10/11/2026 GS", "222 14/11/2026 10/11/2026 US"}, Campos(ds, "Campo8", "Campo5", "Campo12", "Campo11"))
        ' The same call ordered by income date (I.FECINGRESO) descending. In the expected rows the
        ' order flips, and Campo5 and Campo12 trade the due date and the receipt date, with
        ' Campo14/15 relabelled to match.
        Dim porFecha As DataSet = d.Informe().InfCajaChequesRecibidos("", "", "", "", "", "", "", "", "01/11/2026", "15/11/2026", "", "", "", "", "", "", "", "", "", "", "", "",
            d.emp.Moneda, "GS", "GUARANIES", 1D, 0, " AND CR.FECHAVCTO" & EnRango, "", "fecha", " DESC", "I.FECINGRESO", "", "", "MAÑANA", "MAÑANA")
        Assert.Equal({"222 10/11/2026 14/11/2026 Fecha Movimiento  Vcto.", "111 10/11/2026 12/11/2026 Fecha Movimiento  Vcto."}, Campos(porFecha, "Campo8", "Campo5", "Campo12", "Campo14", "Campo15"))
        ' Numero1 is the amount in the cheque's own currency, so the dollar cheque shows 100.
        Assert.Equal({300000D, 100D}, Numeros(ds, "Numero1"))
        ' Numero2 is in the report's currency: 100 dollars at 7.000 gives 700000.
        Assert.Equal({300000D, 700000D}, Numeros(ds, "Numero2"))
        ' Only the first row is checked for the descriptive columns. The client appears as "PEREZ
        ' , ANA" and the drawer as the name Cobrar gives every cheque.
        Assert.Equal("CENTRAL " & d.emp.Sucursal & " EN CARTERA Fecha Vencimiento  Emision B1 BANCO UNO CL1 PEREZ , ANA JUAN LIBRADOR 1 MAÑANA",
                     Campos(ds, "Campo2", "Campo4", "Campo14", "Campo15", "Campo6", "Campo7", "Campo9", "Campo10", "Campo13", "Campo16", "Campo17")(0))
        Dim cab As DataRow = ds.Tables("Cabecera").Rows(0)
        Assert.Equal({"EMPRESA " & d.emp.Codigo, "GS GUARANIES", "VENCIMIENTO", "01/11/2026", "15/11/2026"}, {cab("Campo1"), cab("Campo2"), cab("Campo3"), cab("Campo12"), cab("Campo13")})
    End Sub

    <Fact>
    Public Sub InfControlCargaMovimientosCaja_FacturasYFormasDeCadaIngreso()
        ' Registers 1 and 2 are inside the condition's register range and register 3 is not;
        ' register 1's sale on OtroDia falls outside the date range.
        Dim c1 As Long = NuevaCaja(d.emp, "1"), c2 As Long = NuevaCaja(d.emp, "2"), c3 As Long = NuevaCaja(d.emp, "3")
        ' A sale of 150000 paid with 200000 in cash, giving 50000 in change.
        d.Cobrar(c1, Dia, d.Vender(c1, Dia, 150000), "50000", d.Gs(d.Efe, "200.000"))
        ' A sale of 100 dollars at 7000, paid with 700000 in guaraníes.
        d.Cobrar(c2, Dia, d.Vender(c2, Dia, 100, moneda:=d.Dolar, cotizacion:=7000), "0", d.Gs(d.Efe, "700.000"))
        d.Cobrar(c3, Dia, d.Vender(c3, Dia, 1000), "0", d.Gs(d.Efe, "1.000"))
        d.Cobrar(c1, OtroDia, d.Vender(c1, OtroDia, 2000), "0", d.Gs(d.Efe, "2.000"))

        Dim ds As DataSet = inf.infControlCargaMovimientosCaja("1", "2", "01/11/2026", "15/11/2026", d.emp.Moneda, "GUARANIES", "1", 0, 0,
            " AND C.NUMEROCAJA BETWEEN '1' AND '2' AND CI.FECINGRESO" & EnRango, 0, 0, "MAÑANA", "MAÑANA", "")
        Dim caja1 As String = "1 - COBRADOR " & d.emp.Cobrador, caja2 As String = "2 - COBRADOR " & d.emp.Cobrador
        ' Each income gives two rows: the invoice it paid (FC, in the invoice's currency) and then
        ' its payment form (EFE).
        Assert.Equal({caja1 & " FC GS", caja1 & " EFE GS", caja2 & " FC US", caja2 & " EFE GS"}, Campos(ds, "Campo2", "Campo5", "Campo7"))
        Assert.Equal({"10/11/2026 GS GUARANIES 1 MAÑANA"}, Campos(ds, "Campo1", "Campo3", "Campo4", "Campo8", "Campo9").Distinct())
        ' Numero10 marks the row kind: 1 for an invoice row, 2 for a form row.
        Assert.Equal({1D, 2D, 1D, 2D}, Numeros(ds, "Numero10"))
        ' Numero2 is in each row's own currency, so register 2's dollar invoice shows 100.
        Assert.Equal({150000D, 200000D, 100D, 700000D}, Numeros(ds, "Numero2"))
        ' Numero3 and Numero4 are converted to guaraníes: 100 × 7000 = 700000 for the dollar
        ' invoice.
        Assert.Equal({150000D, 200000D, 700000D, 700000D}, Numeros(ds, "Numero3"))
        Assert.Equal({150000D, 200000D, 700000D, 700000D}, Numeros(ds, "Numero4"))
        ' The change is repeated on both rows of the income it belongs to, as a negative amount.
        Assert.Equal({-50000D, -50000D, 0D, 0D}, Numeros(ds, "Numero7"))
        Assert.Equal("ANAPEREZ", ds.Tables("Detalle").Rows(0)("Campo10"))    ' RTRIM drops the space the SQL adds after NOMBRE
        Dim cab As DataRow = ds.Tables("Cabecera").Rows(0)
        Assert.Equal({"01/11/2026", "15/11/2026", "1", "2", "GUARANIES"}, {cab("Campo2"), cab("Campo3"), cab("Campo4"), cab("Campo5"), cab("Campo6")})
    End Sub

    ' A payment in dollars taken in dollars keeps its cents, as the invoice does.
    <Fact>
    Public Sub InfControlCargaMovimientosCaja_FormaEnLaMonedaDelIngresoConDecimales()
        Dim c1 As Long = NuevaCaja(d.emp, "1")
        ' Both settings must be made before Cobrar, which reads them to record the income in
        ' dollars at 7.000.
        d.MonedaCobro = d.Dolar
        d.CotizacionCobro = "7.000"
        ' "10,75" uses a comma as its decimal mark, while "7.000" uses a dot for thousands.
        d.Cobrar(c1, Dia, d.Vender(c1, Dia, 10.75D, moneda:=d.Dolar, cotizacion:=7000), "0", {d.Efe, d.Dolar, "7.000", "10,75"})
        Dim ds As DataSet = inf.infControlCargaMovimientosCaja("1", "1", Dia, Dia, d.emp.Moneda, "GUARANIES", "1", 0, 2, " AND C.NUMEROCAJA = '1'", 0, 0, "", "", "")
        ' Both the invoice row and the form row keep 10.75, with no rounding to whole units.
        Assert.Equal({10.75D, 10.75D}, Numeros(ds, "Numero3"))
    End Sub

    <Fact>
    Public Sub InfControlCargaMovimientosIngresoEgreso_IngresosYEgresosVarios()
        ' Registers 1 and 2 are in range, register 3 is not, and register 1's expense on OtroDia
        ' falls outside the dates; each helper call makes one row, so three rows are expected.
        Dim c1 As Long = NuevaCaja(d.emp, "1"), c2 As Long = NuevaCaja(d.emp, "2"), c3 As Long = NuevaCaja(d.emp, "3")
        d.Ingresar(c1, Dia, "80000")
        d.Ingresar(c1, Dia, "10", d.Dolar, "7000")
        d.Egresar(c2, Dia, "30000")
        d.Ingresar(c3, Dia, "5000")
        d.Egresar(c1, OtroDia, "4000")

        Dim ds As DataSet = inf.infControlCargaMovimientosIngresoEgreso("1", "2", "01/11/2026", "15/11/2026", d.emp.Moneda, "GUARANIES", "1", 0,
            " AND C.NUMEROCAJA BETWEEN '1' AND '2' AND CI.FECINGRESO" & EnRango, " AND C.NUMEROCAJA BETWEEN '1' AND '2' AND CE.FECHAMOVIMIENTO" & EnRango, "", "", "MAÑANA", "MAÑANA")
        ' Only the first character of Campo2, the register number, is compared, so the cobrador
        ' text after it is not checked here.
        Assert.Equal({"1", "1", "2"}, Campos(ds, "Campo2").Select(Function(c) c.Substring(0, 1)))
        Assert.Equal({"I1 ALQUILER COBRADO GS ALQUILER", "I1 ALQUILER COBRADO US ALQUILER", "E1 LIMPIEZA GS ESCOBAS"}, Campos(ds, "Campo3", "Campo4", "Campo5", "Campo6"))
        Assert.Equal({"10/11/2026 EFE EFECTIVO 1 MAÑANA"}, Campos(ds, "Campo1", "Campo7", "Campo8", "Campo9", "Campo10").Distinct())
        ' Numero3 is the amount in the movement's currency, so the dollar income shows 10.
        Assert.Equal({80000D, 10D, 30000D}, Numeros(ds, "Numero3"))
        ' Numero4 is converted: 10 dollars × 7000 = 70000.
        Assert.Equal({80000D, 70000D, 30000D}, Numeros(ds, "Numero4"))
        ' Numero5 tells incomes (1) from expenses (2).
        Assert.Equal({1D, 1D, 2D}, Numeros(ds, "Numero5"))
        ' Numero2 holds each movement's rate.
        Assert.Equal({1D, 7000D, 1D}, Numeros(ds, "Numero2"))
        Dim cab As DataRow = ds.Tables("Cabecera").Rows(0)
        ' Cabecera Campo1 through Campo7, read as strings, in that order.
        Assert.Equal({"EMPRESA " & d.emp.Codigo, "01/11/2026", "15/11/2026", "1", "2", "GUARANIES", "MAÑANA"}, {1, 2, 3, 4, 5, 6, 7}.Select(Function(n) CStr(cab("Campo" & n))))
    End Sub

    ' A register opened, moved (income, expense, a cash invoice paid with change) and closed on a day; returns NUMCIERRE.
    Private Function DiaCerrado(ByVal numCaja As Long, ByVal fecha As String) As Long
        ' The closing amount follows from the day: 50000 opening + 80000 income − 30000 expense +
        ' 200000 cash − 50000 change = 250000.
        Dim apertura As Long = d.Abrir(numCaja, fecha)
        d.Ingresar(numCaja, fecha, "80000")
        d.Egresar(numCaja, fecha, "30000")
        d.Cobrar(numCaja, fecha, d.Vender(numCaja, fecha, 150000), "50000", d.Gs(d.Efe, "200.000"))
        Return d.Cerrar(numCaja, fecha, apertura, "250.000")
    End Function

    <Fact>
    Public Sub InfSaldoCaja_SaldoRealYMovimientosDeCadaCierre()
        Dim c1 As Long = NuevaCaja(d.emp, "1"), c2 As Long = NuevaCaja(d.emp, "2"), c3 As Long = NuevaCaja(d.emp, "3")
        ' Only the closings of registers 1 and 2 on Dia match the register and FECCIERRE
        ' conditions. Register 3 fails the register range, and register 1's second closing fails
        ' the date.
        Dim cierre1 As Long = DiaCerrado(c1, Dia), cierre2 As Long = DiaCerrado(c2, Dia)
        DiaCerrado(c3, Dia)
        DiaCerrado(c1, OtroDia)
        ' This income is recorded after register 2's closing, so it belongs to no closing and must
        ' not change that closing's rows.
        d.Ingresar(c2, Dia, "9000")      ' after the closing: still open

        Dim ds As DataSet = inf.infSaldoCaja("1", "2", "01/11/2026", "15/11/2026", "", "", False, d.emp.Moneda, "GUARANIES", "1", 0,
            " AND C.NUMEROCAJA BETWEEN '1' AND '2' AND CC.FECCIERRE" & EnRango, "", "", "MAÑANA", "MAÑANA", "")
        Dim filas As DataRow() = ds.Tables("Detalle").Rows.Cast(Of DataRow).ToArray()
        ' Exactly the two closings in range appear, in that order.
        Assert.Equal({CStr(cierre1), CStr(cierre2)}, filas.Select(Function(f) CStr(f("Campo1"))).Distinct())
        For Each cierre As IGrouping(Of String, DataRow) In filas.GroupBy(Function(f) CStr(f("Campo1")))
            Assert.Equal("SALDO REAL", cierre.First()("Campo3"))     ' the real balance heads each closing
            ' Each closing lists the real balance, the income concept, the cash taken for
            ' invoices, the expense (in Numero4) and the change as a negative Numero2. Replacing
            ' "SALDO" in the sort key moves the balance row to the front of the order.
            Assert.Equal({"SALDO REAL 250000 0", "ALQUILER COBRADO 80000 0", "EFECTIVO POR FACTURAS CONTADO  200000 0", "LIMPIEZA 0 30000", "VUELTO -50000 0"},
                         cierre.Select(Function(f) CStr(f("Campo3") & " " & CDec(f("Numero2")).ToString("0") & " " & If(IsDBNull(f("Numero4")), 0D, CDec(f("Numero4"))).ToString("0"))).OrderBy(Function(x) x.Replace("SALDO", " ")))
        Next
        Assert.Equal({CStr(cierre1) & " 1 - COBRADOR " & d.emp.Cobrador & " GUARANIES EFECTIVO 1 MAÑANA", CStr(cierre2) & " 2 - COBRADOR " & d.emp.Cobrador & " GUARANIES EFECTIVO 1 MAÑANA"},
                     Campos(ds, "Campo1", "Campo2", "Campo4", "Campo5", "Campo6", "Campo7").Distinct())
        ' Campo8 and Campo9 hold text that starts with the day, so only the start is checked.
        Assert.StartsWith("10/11/2026 ", CStr(filas(0)("Campo8")))
        Assert.StartsWith("10/11/2026 ", CStr(filas(0)("Campo9")))
        ' Numero5 takes only the values 0 and 1 across all rows.
        Assert.Equal({0D, 1D}, Numeros(ds, "Numero5").Distinct().OrderBy(Function(n) n))
        Assert.Equal("01/11/2026", ds.Tables("Cabecera").Rows(0)("Campo2"))
    End Sub

    <Fact>
    Public Sub InfResumenCobroContado_FormasYVueltoEnLaMonedaDelInforme()
        Dim c1 As Long = NuevaCaja(d.emp, "1"), c2 As Long = NuevaCaja(d.emp, "2"), c3 As Long = NuevaCaja(d.emp, "3")
        ' Register 1 pays a 140000 sale with 100000 in cash and 50000 by card, giving 10000 in
        ' change; register 2 pays its 140000 sale with 20 dollars.
        d.Cobrar(c1, Dia, d.Vender(c1, Dia, 140000), "10000", d.Gs(d.Efe, "100.000"), d.Gs(d.Tar, "50.000"))
        d.Cobrar(c2, Dia, d.Vender(c2, Dia, 140000), "0", {d.Efe, d.Dolar, "7.000", "20"})
        d.Cobrar(c3, Dia, d.Vender(c3, Dia, 1000), "0", d.Gs(d.Efe, "1.000"))
        d.Cobrar(c1, OtroDia, d.Vender(c1, OtroDia, 2000), "0", d.Gs(d.Efe, "2.000"))

        ' In dollars at 7.000: amounts in guaraníes are converted, amounts in dollars stay as they are.
        Dim ds As DataSet = inf.infResumenCobroContado("1", "2", "01/11/2026", "15/11/2026", d.Dolar, "DOLARES", "7000", 2,
            " AND C.NUMEROCAJA BETWEEN '1' AND '2' AND CI.FECINGRESO" & EnRango, 1, "", "", "MAÑANA", "MAÑANA", "")
        Dim caja1 As String = "1 - COBRADOR " & d.emp.Cobrador, caja2 As String = "2 - COBRADOR " & d.emp.Cobrador
        Assert.Equal({caja1 & " EFE EFECTIVO GS GUARANIES  -10000 -1.43", caja1 & " EFE EFECTIVO GS GUARANIES  100000 14.29",
                      caja1 & " TAR TARJETA VI VISA TAR 50000 7.14", caja2 & " EFE EFECTIVO US DOLARES  20 20.00"},
                     ds.Tables("Detalle").Rows.Cast(Of DataRow).Select(Function(f) String.Join(" ", {2, 3, 4, 5, 6, 7}.Select(Function(n) CStr(f("Campo" & n)))) & " " &
                         CDec(f("Numero1")).ToString("0", Globalization.CultureInfo.InvariantCulture) & " " & CDec(f("Numero2")).ToString("0.00", Globalization.CultureInfo.InvariantCulture)).OrderBy(Function(x) x, StringComparer.Ordinal))
        ' Campo10 is empty on every row.
        Assert.Equal({"10/11/2026  1 MAÑANA"}, Campos(ds, "Campo1", "Campo10", "Campo11", "Campo12").Distinct())
        Dim cab As DataRow = ds.Tables("Cabecera").Rows(0)
        Assert.Equal({"DOLARES", "1", "2"}, {cab("Campo6"), cab("Campo4"), cab("Campo5")})
        Assert.Equal(7000D, cab("Numero2"))
    End Sub

    <Fact>
    Public Sub InfComposicionMoneda_TotalesPorCajaMonedaYOrigen()
        Dim c1 As Long = NuevaCaja(d.emp, "1"), c2 As Long = NuevaCaja(d.emp, "2"), c3 As Long = NuevaCaja(d.emp, "3")
        ' The payment of 150000 gives 10000 in change on a 140000 sale; the two guaraní incomes of
        ' 80000 and 20000 are expected as one 100000 row.
        d.Cobrar(c1, Dia, d.Vender(c1, Dia, 140000), "10000", d.Gs(d.Efe, "150.000"))
        d.Ingresar(c1, Dia, "80000")
        d.Ingresar(c1, Dia, "20000")
        d.Ingresar(c1, Dia, "10", d.Dolar, "7000")
        d.Egresar(c1, Dia, "30000")
        d.Ingresar(c2, Dia, "5000")
        d.Ingresar(c3, Dia, "6000")
        d.Egresar(c1, OtroDia, "4000")

        Dim ds As DataSet = inf.infComposicionMoneda("1", "2", "01/11/2026", "15/11/2026", d.Dolar, "DOLARES", "7000", 2,
            " AND C.NUMEROCAJA BETWEEN '1' AND '2' AND CI.FECINGRESO" & EnRango, " AND C.NUMEROCAJA BETWEEN '1' AND '2' AND CE.FECHAMOVIMIENTO" & EnRango)
        Dim caja1 As String = "1 - COBRADOR " & d.emp.Cobrador, caja2 As String = "2 - COBRADOR " & d.emp.Cobrador
        ' Origins are numbered: 1 invoice payments, 2 incomes, 3 expenses, 4 change, with one row
        ' for each register, origin and currency.
        Assert.Equal({caja1 & " 1 COBRO DE FACTURAS CONTADO GS", caja1 & " 2 INGRESOS GS", caja1 & " 3 EGRESOS GS", caja1 & " 4 VUELTO GS", caja1 & " 2 INGRESOS US", caja2 & " 2 INGRESOS GS"},
                     Campos(ds, "Campo2", "Campo3", "Campo4", "Campo5"))
        ' Expenses and change are negative. The dollar income keeps its own amount, 10.
        Assert.Equal({150000D, 100000D, -30000D, -10000D, 10D, 5000D}, Numeros(ds, "Numero1"))
        ' Converted at 7000: 150000 gives 21.43, 100000 gives 14.29, −30000 gives −4.29, −10000
        ' gives −1.43, and 5000 gives 0.714, shown as 0.71; the dollar row stays 10.
        Assert.Equal({21.43D, 14.29D, -4.29D, -1.43D, 10D, 0.71D}, Numeros(ds, "Numero2"))
        Assert.Equal({"10/11/2026"}, Campos(ds, "Campo1").Distinct())
        Assert.Equal("DOLARES", ds.Tables("Cabecera").Rows(0)("Campo6"))
    End Sub

    ' Register 1's day: cash invoice paid in cash (with change) and by card, a credit sale, a cancelled sale,
    ' an income and an expense; register 2 and another day outside. Returns the rows as "ORDEN NUMFORCOBRO importe".
    Private Function DiaDeRendicion(ByVal c1 As Long, ByVal c2 As Long) As String()
        ' These calls set register 1's day, and the caller must already have opened the register
        ' for the sales to get its NUMAPERTURA.
        d.Cobrar(c1, Dia, d.Vender(c1, Dia, 140000), "10000", d.Gs(d.Efe, "100.000"), d.Gs(d.Tar, "50.000"))
        d.Vender(c1, Dia, 300000, modalidad:=1)
        d.Vender(c1, Dia, 70000, estado:=1)
        d.Ingresar(c1, Dia, "80000")
        d.Egresar(c1, Dia, "30000")
        d.Ingresar(c2, Dia, "5000")
        ' A second credit sale on OtroDia, which the query just below leaves out through the date.
        d.Vender(c1, OtroDia, 1000, modalidad:=1)
        ' The credit sale of Dia is the highest credit code on that date. Its report text is the
        ' voucher type "FC" followed by the NUMVENTA that Vender builds.
        Dim credito As String = "FC 001-001-" & CLng(Ejecutar("SELECT MAX(CODVENTA) FROM VENTAS WHERE MODALIDADPAGO = 1 AND CODEMPRESA = @p0 AND FECHAVENTA = CONVERT(DATETIME, @p1, 103)", d.emp.Codigo, Dia))
        ' Only one sale is cancelled, so MAX finds it.
        Dim anulada As String = "FC 001-001-" & CLng(Ejecutar("SELECT MAX(CODVENTA) FROM VENTAS WHERE ESTADO = 1 AND CODEMPRESA = @p0", d.emp.Codigo))
        ' ORDEN groups the rows: 1 payment forms (the change as −10000), 2 credit sales, 3
        ' cancelled sales, 4 incomes, 5 expenses. The array is already in ordinal order, matching
        ' what Rendicion returns.
        Return {"1 EFE -10000", "1 EFE 100000", "1 TAR 50000", "2 " & credito & " 300000", "3 " & anulada & " 70000", "4 I1 80000", "5 E1 30000"}
    End Function

    Private Shared Function Rendicion(ByVal ds As DataSet) As IEnumerable(Of String)
        ' Sorting ordinally makes the comparison independent of the report's own row order; "-"
        ' sorts before digits, so "1 EFE -10000" comes first.
        Return ds.Tables("Detalle").Rows.Cast(Of DataRow).Select(Function(f) CStr(f("Campo11") & " " & f("Campo3") & " " & CDec(f("Numero1")).ToString("0"))).OrderBy(Function(x) x, StringComparer.Ordinal)
    End Function

    <Fact>
    Public Sub InfPlanillaRendicionCajaSinCerrar_MovimientosAbiertosYVentasDelDia()
        Dim c1 As Long = NuevaCaja(d.emp, "1"), c2 As Long = NuevaCaja(d.emp, "2")
        ' Opened before the day's movements, so every sale Vender inserts is linked to this
        ' opening.
        Dim apertura As Long = d.Abrir(c1, Dia)
        Dim esperado As String() = DiaDeRendicion(c1, c2)
        ' Dated OtroDia, so every date condition passed below leaves it out.
        d.Ingresar(c1, OtroDia, "6000")

        Dim ds As DataSet = inf.infPlanillaRendicionCajaSinCerrar("1", Dia, "", d.emp.Moneda, "GUARANIES", "1", 0,
            " AND C.NUMEROCAJA = '1' AND CI.FECINGRESO = CONVERT(DATETIME, '10/11/2026', 103) ", " AND C.NUMEROCAJA = '1' AND CE.FECHAMOVIMIENTO = CONVERT(DATETIME, '10/11/2026', 103) ",
            " AND C.NUMEROCAJA = '1' AND V.FECHAVENTA = CONVERT(DATETIME, '10/11/2026', 103) ", "", "", "MAÑANA", "MAÑANA", CStr(apertura), " AND CA.NUMAPERTURA = " & apertura)
        Assert.Equal(esperado, Rendicion(ds))
        Dim filas As DataRow() = ds.Tables("Detalle").Rows.Cast(Of DataRow).ToArray()
        Assert.Equal({"10/11/2026"}, Campos(ds, "Campo1").Distinct())
        ' esperado(3) is "2 FC 001-001-N 300000". Substring(2, Length − 9) drops the leading "2 "
        ' and the trailing " 300000" (7 characters), leaving "FC 001-001-N".
        Assert.Equal("VENTAS POR FACTURA CRÉDITO " & esperado(3).Substring(2, esperado(3).Length - 9) & " - PEREZ ANA", filas.First(Function(f) f("Campo11") = "2")("Campo12") & " " & filas.First(Function(f) f("Campo11") = "2")("Campo4"))
        ' Exactly one row ends in TAR: the card form, with the card type's number and name.
        Assert.Equal("VI VISA TAR", Campos(ds, "Campo5", "Campo6", "Campo7").Single(Function(c) c.EndsWith("TAR")))
        ' The expense row carries its section title in Campo12, and its type, description,
        ' register and shift in the columns read here.
        Assert.Equal("EGRESOS VARIOS LIMPIEZA ESCOBAS 1 MAÑANA", filas.Single(Function(f) f("Campo11") = "5")("Campo12") & " " & Campos(ds, "Campo4", "Campo13", "Campo8", "Campo9").Single(Function(c) c.StartsWith("LIMPIEZA")))
        Dim cab As DataRow = ds.Tables("Cabecera").Rows(0)
        Assert.Equal({Dia, "1", CStr(apertura)}, {cab("Campo2"), cab("Campo4"), cab("Campo9")})
    End Sub

    <Fact>
    Public Sub InfPlanillaRendicionCajaCerrada_MovimientosDelCierreYVentasDelDia()
        Dim c1 As Long = NuevaCaja(d.emp, "1"), c2 As Long = NuevaCaja(d.emp, "2")
        ' Both registers are opened on Dia so that each can be closed afterwards.
        Dim apertura As Long = d.Abrir(c1, Dia), apertura2 As Long = d.Abrir(c2, Dia)
        Dim esperado As String() = DiaDeRendicion(c1, c2)
        Dim cierre As Long = d.Cerrar(c1, Dia, apertura, "250.000")
        d.Cerrar(c2, Dia, apertura2, "5.000")
        ' A second opening and closing of register 1 on OtroDia, which the FECCIERRE condition
        ' below leaves out.
        Dim otra As Long = d.Abrir(c1, OtroDia)
        d.Ingresar(c1, OtroDia, "6000")
        d.Cerrar(c1, OtroDia, otra, "6.000")

        Dim ds As DataSet = inf.infPlanillaRendicionCajaCerrada("1", Dia, "", d.emp.Moneda, "GUARANIES", "1", 0,
            " AND C.NUMEROCAJA = '1' AND CC.FECCIERRE = CONVERT(DATETIME, '10/11/2026', 103) ", "", "", "MAÑANA", "MAÑANA", CStr(apertura),
            " AND V.FECHAVENTA = CONVERT(DATETIME, '10/11/2026', 103) ", " AND CA.NUMAPERTURA = " & apertura)
        Assert.Equal(esperado, Rendicion(ds))
        ' Every row carries the one closing in range, register 1's cobrador and the shift.
        Assert.Equal({CStr(cierre) & " 1 - COBRADOR " & d.emp.Cobrador & " 1 MAÑANA"}, Campos(ds, "Campo1", "Campo2", "Campo8", "Campo9").Distinct())
        ' Only one row has a non-empty Campo13: the expense's description.
        Assert.Equal("ESCOBAS", Campos(ds, "Campo13").Single(Function(c) c <> ""))
        Assert.Equal({Dia, "1", CStr(apertura)}, {ds.Tables("Cabecera").Rows(0)("Campo2"), ds.Tables("Cabecera").Rows(0)("Campo4"), ds.Tables("Cabecera").Rows(0)("Campo9")})
    End Sub

    <Fact>
    Public Sub InfRangoTotalConceptoCaja_TotalesPorConceptoDeCadaCaja()
        Dim c1 As Long = NuevaCaja(d.emp, "1"), c2 As Long = NuevaCaja(d.emp, "2"), c3 As Long = NuevaCaja(d.emp, "3")
        d.Ingresar(c1, Dia, "80000")
        d.Ingresar(c1, Dia, "20000")
        d.Egresar(c1, Dia, "30000")
        d.Cobrar(c1, Dia, d.Vender(c1, Dia, 150000), "50000", d.Gs(d.Efe, "200.000"))
        d.Ingresar(c2, Dia, "5000")
        d.Ingresar(c3, Dia, "6000")
        d.Egresar(c1, OtroDia, "4000")

        ' Campo1 is 1 for income concepts and 2 for expense concepts. The two ALQUILER incomes
        ' (80000 + 20000) are expected as one 100000 row, while the invoice cash and its −50000
        ' change stay separate rows.
        Dim ds As DataSet = inf.infRangoTotalConceptoCaja("1", "2", "01/11/2026", "15/11/2026", d.emp.Moneda, "GUARANIES", "1", 0, 0,
            " AND C.NUMEROCAJA BETWEEN '1' AND '2' AND CI.FECINGRESO" & EnRango, " AND C.NUMEROCAJA BETWEEN '1' AND '2' AND CE.FECHAMOVIMIENTO" & EnRango, "", "", "MAÑANA", "MAÑANA", "", "")
        Assert.Equal({"1 1 ALQUILER COBRADO 100000 0", "1 1 EFECTIVO POR FACTURAS CONTADO  -50000 0", "1 1 EFECTIVO POR FACTURAS CONTADO  200000 0", "1 2 LIMPIEZA 0 30000", "2 1 ALQUILER COBRADO 5000 0"},
                     ds.Tables("Detalle").Rows.Cast(Of DataRow).Select(Function(f) CStr(f("Campo2")).Substring(0, 1) & " " & f("Campo1") & " " & f("Campo3") & " " &
                         If(IsDBNull(f("Numero2")), 0D, CDec(f("Numero2"))).ToString("0") & " " & If(IsDBNull(f("Numero4")), 0D, CDec(f("Numero4"))).ToString("0")).OrderBy(Function(x) x, StringComparer.Ordinal))
        Assert.Equal({"GS 1 MAÑANA"}, Campos(ds, "Campo4", "Campo5", "Campo6").Distinct())
        Assert.Equal({"01/11/2026", "15/11/2026", "1", "2"}, {ds.Tables("Cabecera").Rows(0)("Campo2"), ds.Tables("Cabecera").Rows(0)("Campo3"), ds.Tables("Cabecera").Rows(0)("Campo4"), ds.Tables("Cabecera").Rows(0)("Campo5")})
    End Sub

    <Fact>
    Public Sub InfArqueoCajaShop_TotalesDelTurno()
        Dim c1 As Long = NuevaCaja(d.emp, "1"), c2 As Long = NuevaCaja(d.emp, "2")
        Dim apertura As Long = d.Abrir(c1, Dia)
        ' The report counts cash income as payment form code 1.
        d.Cobrar(c1, Dia, d.Vender(c1, Dia, 100000, descuento:=10000), "0", {1L, d.emp.Moneda, "1", "100.000"})
        d.Cobrar(c1, Dia, d.Vender(c1, Dia, 50000), "0", d.Gs(d.Tar, "50.000"))
        d.Vender(c1, Dia, 300000, modalidad:=1)
        d.Vender(c1, Dia, 7000, estado:=1)
        d.Vender(c1, OtroDia, 9000)
        d.Vender(c2, Dia, 8000)
        ' Returns are inserted directly: 20000 on Dia counts, and 3000 on OtroDia does not. Each
        ' array is {register, day, amount}, bound to @p5, @p3 and @p4.
        For Each dv As Object() In {New Object() {c1, Dia, 20000}, New Object() {c1, OtroDia, 3000}}
            NuevoCodigo("DEVOLUCION", "CODDEVOLUCION", "INSERT INTO DEVOLUCION (CODDEVOLUCION, CODEMPRESA, CODSUCURSAL, FECHADEVOLUCION, ESTADO, TOTALDEVOLUCION, NUMCAJA, CODTURNO) " &
                        "VALUES (@p0, @p1, @p2, CONVERT(DATETIME, @p3, 103), 0, @p4, @p5, @p6)", d.emp.Codigo, d.emp.Sucursal, dv(1), dv(2), dv(0), d.Turno)
        Next
        d.Egresar(c1, Dia, "30000")
        d.Egresar(c1, Dia, "5000")
        d.Egresar(c2, Dia, "1000")
        d.Ingresar(c1, Dia, "40000")
        d.Cerrar(c1, Dia, apertura, "250.000")

        Dim ds As DataSet = inf.infArqueoCajaShop("1", "1", Dia, Dia, d.emp.Moneda, "GUARANIES", "1", 0, 0,
            " AND C.CODEMPRESA = " & d.emp.Codigo & " AND C.NUMEROCAJA = '1' AND T.NUMTURNO = '1' AND FECHAVENTA = CONVERT(DATETIME, '10/11/2026', 103) ", "1", "1", CStr(apertura))
        Assert.Equal(1, ds.Tables("Detalle").Rows.Count)
        ' cash and credit sales, discounts, card, returns, cash income, expenses, closing balance less the income counted as opening
        Assert.Equal({150000D, 300000D, 10000D, 50000D, 20000D, 100000D, 35000D, 210000D}, Enumerable.Range(1, 8).Select(Function(n) CDec(ds.Tables("Detalle").Rows(0)("Numero" & n))))
        Dim cab As DataRow = ds.Tables("Cabecera").Rows(0)
        Assert.Equal({"EMPRESA " & d.emp.Codigo, Dia, "1", "GUARANIES", CStr(apertura), "1"}, {cab("Campo1"), cab("Campo2"), cab("Campo4"), cab("Campo6"), cab("Campo7"), cab("Campo8")})
    End Sub

    ' Expenses on two days of the range add up to one total.
    <Fact>
    Public Sub InfArqueoCajaShop_GastosDeVariosDias()
        ' No opening, sale or closing; the report gets "0" as its opening number.
        Dim c1 As Long = NuevaCaja(d.emp, "1")
        d.Egresar(c1, Dia, "30000")
        ' A second expense on a different day that still falls inside EnRango.
        d.Egresar(c1, "12/11/2026", "5000")
        Dim ds As DataSet = inf.infArqueoCajaShop("1", "1", "01/11/2026", "15/11/2026", d.emp.Moneda, "GUARANIES", "1", 0, 0,
            " AND C.CODEMPRESA = " & d.emp.Codigo & " AND C.NUMEROCAJA = '1' AND FECHAVENTA" & EnRango, "1", "1", "0")
        ' 30000 + 5000 across both days.
        Assert.Equal(35000D, CDec(ds.Tables("Detalle").Rows(0)("Numero7")))
    End Sub

    <Fact>
    Public Sub InfListadoComprobanteAnulado_AnuladosDelRangoPorTipo()
        ' Three vouchers are annulled: two dated inside the range and one on OtroDia. The expected
        ' rows pair the one given 1 with "NOTA DE CREDITO" and the ones given 0 with "RECIBO".
        Dim caja As New SentCaja.Caja
        For Each a As Object() In {New Object() {"001-001-0000010", Dia, 1}, New Object() {"001-001-0000011", "12/11/2026", 0}, New Object() {"001-001-0000012", OtroDia, 0}}
            Assert.True(caja.AnularComprobante(d.emp.Sucursal, d.Factura, CStr(a(0)), CStr(a(1)), d.Cliente, d.emp.Cobrador, CInt(a(2)), d.emp.Moneda, "1", "1", d.emp.Usuario, d.emp.Codigo))
        Next

        ' This report takes the path of a schema file located in the test run's base directory.
        Dim ds As DataSet = inf.infListadoComprobanteAnulado(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DsInforme.xsd"), d.emp.Codigo, "EMPRESA", d.emp.Moneda,
            "GS", "GUARANIES", 1D, "01/11/2026", "15/11/2026", "1", "9", 0, " AND CA.FECHACOMPROBANTE" & EnRango)
        ' Only the two in-range vouchers appear, with the later-dated RECIBO row first.
        Assert.Equal({"RECIBO 12/11/2026 FC 001-001-0000011", "NOTA DE CREDITO 10/11/2026 FC 001-001-0000010"}, Campos(ds, "Campo1", "Campo2", "Campo3", "Campo4"))
        ' Every row shows the same cobrador and client.
        Assert.Equal({d.emp.Cobrador & " COBRADOR " & d.emp.Cobrador & " CL1 PEREZ ANA"}, Campos(ds, "Campo5", "Campo6", "Campo7", "Campo8").Distinct())
        ' Numero1 is 0 on both rows.
        Assert.Equal({0D, 0D}, Numeros(ds, "Numero1"))
        Dim cab As DataRow = ds.Tables("Cabecera").Rows(0)
        Assert.Equal({"EMPRESA", "GUARANIES", "01/11/2026", "15/11/2026", "1", "9"}, {cab("Campo1"), cab("Campo2"), cab("Campo3"), cab("Campo4"), cab("Campo7"), cab("Campo8")})
    End Sub
End Class
