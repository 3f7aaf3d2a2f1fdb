' Listings of master data (TalnoTec Informes): each report lists the rows of its company only, and where
' it takes a tipo, 1 orders by the zero-padded number and anything else by the code as text.
Public Class InformesListadosTests
    Inherits InformesDatos
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets a company of its own; rows of
    ''' any other Empresa are what each report must leave out.
    ''' </summary>
    Private ReadOnly emp As New Empresa
    ''' <summary>
    ''' Field initializers run in declaration order, so emp exists before the report is built for
    ''' it; the headers checked below expect "EMPRESA " followed by that company's code.
    ''' </summary>
    Private ReadOnly inf As TalnoTec.Informes = NuevoInforme(emp)

    ' Rows codes "10" and "9": padded they sort 9, 10; as text 10, 9.
    Private Shared Sub OrdenPorTipo(ByVal informe As Func(Of Byte, DataSet), ByVal ParamArray extra() As String)
        ' Under tipo 1 the codes compare as zero-padded numbers, so "9" ranks before "10".
        Dim esperado1 As String() = {"9", "10"}
        ' extra lists codes expected after the two in both orders; no call in this file passes
        ' any, so each report must return exactly these two rows.
        Assert.Equal(esperado1.Concat(extra), Campos(informe(1), "Campo1"))
        ' Tipo 0 stands for the text order, where "10" precedes "9" because '1' sorts before '9';
        ' reversing the list works because there are just two codes.
        Assert.Equal(esperado1.Reverse().Concat(extra), Campos(informe(0), "Campo1"))
    End Sub

    <Fact>
    Public Sub InfCaja_ListaLasCajasConCuentaYCobrador()
        ' The account key is kept so that C1 can point at it; its number and name must show in
        ' C1's row.
        Dim cuenta As Long = NuevaCuenta(emp, "1.1.01", "CAJA CHICA")
        Dim caja As New SentCaja.Caja
        Assert.True(caja.Insertar("C1", emp.Sucursal, CStr(cuenta), emp.Cobrador, emp.Usuario, emp.Codigo))
        ' C2 has no account, which the report must show as empty account fields.
        Assert.True(caja.Insertar("C2", emp.Sucursal, "", emp.Cobrador, emp.Usuario, emp.Codigo))
        Dim otra As New Empresa
        ' C9 belongs to a second company and must not be listed.
        Assert.True(caja.Insertar("C9", otra.Sucursal, "", otra.Cobrador, otra.Usuario, otra.Codigo))

        ' The result of this first run is dropped; only the second is checked.
        inf.InfCaja()
        Dim ds As DataSet = inf.InfCaja()    ' a second run lists the same rows, not twice as many
        Dim filas As DataRowCollection = ds.Tables("Detalle").Rows
        Assert.Equal({"C1", "C2"}, Campos(ds, "Campo1"))
        ' Campo2 to Campo9 read: branch code and name, account number and name, collector code and
        ' name, user, and today's date as dd/MM/yyyy; the "CENTRAL", "COBRADOR" and "USUARIO"
        ' texts are the descriptions emp's own rows carry.
        Assert.Equal({CStr(emp.Sucursal), "CENTRAL " & emp.Sucursal, "1.1.01", "CAJA CHICA", CStr(emp.Cobrador), "COBRADOR " & emp.Cobrador, "USUARIO " & emp.Usuario, Today.ToString("dd/MM/yyyy")},
                     {2, 3, 4, 5, 6, 7, 8, 9}.Select(Function(n) CStr(filas(0)("Campo" & n))))
        ' Comparing with "" requires an empty string here, not DBNull.
        Assert.Equal("", filas(1)("Campo4"))
        Assert.Equal("", filas(1)("Campo5"))
        Assert.Equal(1, ds.Tables("Cabecera").Rows.Count)
        Assert.Equal("EMPRESA " & emp.Codigo, ds.Tables("Cabecera").Rows(0)("Campo1"))
    End Sub

    <Fact>
    Public Sub InfTipoEgreso_ListaLosConceptosConSuPrioridad()
        Dim cuenta As Long = NuevaCuenta(emp, "5.1.01", "GASTOS VARIOS")
        ' Priority 1 with an account: the row shows "SI" and the account's number and name.
        NuevoTipoEgreso(emp, "01", "COMBUSTIBLE", 1, cuenta)
        ' Priority 0 and account 0: "NO" and empty account fields.
        NuevoTipoEgreso(emp, "02", "LIMPIEZA", 0, 0)
        ' The same code "01" under another company, so the report must filter by company, not
        ' merely list distinct codes.
        NuevoTipoEgreso(New Empresa, "01", "OTRA EMPRESA", 0, 0)

        inf.InfTipoEgreso()
        Dim ds As DataSet = inf.InfTipoEgreso()
        Dim filas As DataRowCollection = ds.Tables("Detalle").Rows
        Assert.Equal({"01", "02"}, Campos(ds, "Campo1"))
        Assert.Equal({"COMBUSTIBLE", "5.1.01", "GASTOS VARIOS", "USUARIO " & emp.Usuario, Today.ToString("dd/MM/yyyy"), "SI"},
                     {2, 3, 4, 5, 6, 7}.Select(Function(n) CStr(filas(0)("Campo" & n))))
        ' Campo5 and Campo6 (user and date) are not checked for the second row.
        Assert.Equal({"LIMPIEZA", "", "", "NO"}, {2, 3, 4, 7}.Select(Function(n) CStr(filas(1)("Campo" & n))))
        Assert.Equal(1, ds.Tables("Cabecera").Rows.Count)
    End Sub

    <Fact>
    Public Sub InfMoneda_OrdenaPorNumeroOCodigo()
        ' emp comes with currency rows of its own (other tests use emp.Moneda); deleting them
        ' leaves only the two below, which OrdenPorTipo expects exactly.
        Ejecutar("DELETE FROM MONEDA WHERE CODEMPRESA = @p0", emp.Codigo)
        ' The last two arguments show up as Campo4 and Campo5: 1 gives "SI" and 0 gives "NO".
        NuevaMoneda(emp, "10", "DOLARES", "US$", 1, 0)
        NuevaMoneda(emp, "9", "GUARANIES", "GS", 0, 1)
        OrdenPorTipo(AddressOf inf.infMoneda)
        Dim ds As DataSet = inf.infMoneda(1)
        ' With tipo 1 the "9" row comes first, so its flags 0 and 1 read "NO", "SI".
        Assert.Equal({"9", "GUARANIES", "GS", "NO", "SI"}, {1, 2, 3, 4, 5}.Select(Function(n) CStr(ds.Tables("Detalle").Rows(0)("Campo" & n))))
        Assert.Equal({"DOLARES", "US$", "SI", "NO"}, {2, 3, 4, 5}.Select(Function(n) CStr(ds.Tables("Detalle").Rows(1)("Campo" & n))))
        Assert.Equal("EMPRESA " & emp.Codigo, ds.Tables("Cabecera").Rows(0)("Campo1"))
    End Sub

    <Fact>
    Public Sub InfCobrador_ConSuUsuario()
        ' Clears the company's collectors, emp's own included, so only the two inserted here are
        ' listed.
        Ejecutar("DELETE FROM COBRADOR WHERE CODEMPRESA = @p0", emp.Codigo)
        Ejecutar("INSERT INTO COBRADOR (CODCOBRADOR, NUMCOBRADOR, DESCOBRADOR, CODEMPRESA, USUARIO) VALUES (@p0, '10', 'JUAN', @p1, @p2)", Nuevo("COBRADOR", "CODCOBRADOR"), emp.Codigo, emp.Usuario)
        ' Collector "9" is inserted without USUARIO, so its Campo3 must come out as empty text.
        Ejecutar("INSERT INTO COBRADOR (CODCOBRADOR, NUMCOBRADOR, DESCOBRADOR, CODEMPRESA) VALUES (@p0, '9', 'PEDRO', @p1)", Nuevo("COBRADOR", "CODCOBRADOR"), emp.Codigo)
        OrdenPorTipo(AddressOf inf.infCobrador)
        Dim ds As DataSet = inf.infCobrador(1)
        Dim filas As DataRowCollection = ds.Tables("Detalle").Rows
        Assert.Equal({"PEDRO", ""}, {filas(0)("Campo2"), filas(0)("Campo3")})
        Assert.Equal({"JUAN", "USUARIO " & emp.Usuario}, {filas(1)("Campo2"), filas(1)("Campo3")})
        Assert.Equal("EMPRESA " & emp.Codigo, ds.Tables("Cabecera").Rows(0)("Campo1"))
    End Sub

    <Fact>
    Public Sub InfTipoFormaCobro_ListaLasFormasDeLaEmpresa()
        NuevaFormaCobro(emp, "EFE", "EFECTIVO")
        NuevaFormaCobro(emp, "CHE", "CHEQUE")
        NuevaFormaCobro(New Empresa, "TAR", "TARJETA")
        Dim ds As DataSet = inf.InfTipoFormaCobro()
        ' No tipo is taken, so the test sorts the "code description" pairs itself and checks only
        ' the set; "TAR" of the other company must not appear.
        Assert.Equal({"CHE CHEQUE", "EFE EFECTIVO"}, ds.Tables("Detalle").Rows.Cast(Of DataRow).Select(Function(f) f("Campo1") & " " & f("Campo2")).OrderBy(Function(s) s))
        Assert.Equal("EMPRESA " & emp.Codigo, ds.Tables("Cabecera").Rows(0)("Campo1"))
    End Sub

    <Fact>
    Public Sub InfPaisDepartamentoCiudadZona_OrdenanPorNumeroOCodigo()
        ' Only the "10" country, department and city keep their keys; the "9" rows have no
        ' children.
        Dim pais As Long = NuevoCodigo("PAIS", "CODPAIS", "INSERT INTO PAIS (CODPAIS, CODEMPRESA, NUMPAIS, DESPAIS) VALUES (@p0, @p1, @p2, @p3)", emp.Codigo, "10", "PARAGUAY")
        NuevoCodigo("PAIS", "CODPAIS", "INSERT INTO PAIS (CODPAIS, CODEMPRESA, NUMPAIS, DESPAIS) VALUES (@p0, @p1, @p2, @p3)", emp.Codigo, "9", "BRASIL")
        Dim depto As Long = NuevoCodigo("DEPARTAMENTO", "CODDEPARTAMENTO", "INSERT INTO DEPARTAMENTO (CODDEPARTAMENTO, CODEMPRESA, CODPAIS, NUMDEPARTAMENTO, DESDEPARTAMENTO) VALUES (@p0, @p1, @p2, @p3, @p4)", emp.Codigo, pais, "10", "CENTRAL")
        NuevoCodigo("DEPARTAMENTO", "CODDEPARTAMENTO", "INSERT INTO DEPARTAMENTO (CODDEPARTAMENTO, CODEMPRESA, CODPAIS, NUMDEPARTAMENTO, DESDEPARTAMENTO) VALUES (@p0, @p1, @p2, @p3, @p4)", emp.Codigo, pais, "9", "ITAPUA")
        ' Cities carry no company column and reach the company only through their department.
        Dim ciudad As Long = NuevoCodigo("CIUDAD", "CODCIUDAD", "INSERT INTO CIUDAD (CODCIUDAD, CODDEPARTAMENTO, NUMCIUDAD, DESCIUDAD) VALUES (@p0, @p1, @p2, @p3)", depto, "10", "LUQUE")
        NuevoCodigo("CIUDAD", "CODCIUDAD", "INSERT INTO CIUDAD (CODCIUDAD, CODDEPARTAMENTO, NUMCIUDAD, DESCIUDAD) VALUES (@p0, @p1, @p2, @p3)", depto, "9", "ITA")
        For Each z As String() In {New String() {"10", "CENTRO"}, New String() {"9", "NORTE"}}
            NuevoCodigo("ZONA", "CODZONA", "INSERT INTO ZONA (CODZONA, CODEMPRESA, CODCIUDAD, NUMZONA, DESZONA) VALUES (@p0, @p1, @p2, @p3, @p4)", emp.Codigo, ciudad, z(0), z(1))
        Next

        OrdenPorTipo(AddressOf inf.infPais)
        OrdenPorTipo(AddressOf inf.infDepartamento)
        OrdenPorTipo(AddressOf inf.infCiudad)
        OrdenPorTipo(AddressOf inf.infZona)
        Assert.Equal({"BRASIL", "PARAGUAY"}, Campos(inf.infPais(1), "Campo2"))
        ' Campos joins the named fields with a space: the department name, then its country's
        ' name; the "9" department comes first.
        Assert.Equal({"ITAPUA PARAGUAY", "CENTRAL PARAGUAY"}, Campos(inf.infDepartamento(1), "Campo2", "Campo3"))
        Assert.Equal({"ITA CENTRAL", "LUQUE CENTRAL"}, Campos(inf.infCiudad(1), "Campo2", "Campo3"))
        Dim ds As DataSet = inf.infZona(1)
        Assert.Equal({"NORTE LUQUE", "CENTRO LUQUE"}, Campos(ds, "Campo2", "Campo3"))
        Assert.Equal("EMPRESA " & emp.Codigo, ds.Tables("Cabecera").Rows(0)("Campo1"))
    End Sub

    <Fact>
    Public Sub InfTipoComprobante_MarcaLosUsosYOrdenaSegunTipo()
        Dim cuenta As Long = NuevaCuenta(emp, "4.1.01", "VENTAS MERCADERIAS")
        Dim tc As New SentTipoComprobante.TipoComprobante
        ' The ten "0"/"1" arguments after the description are flags; the account goes as text.
        Assert.True(tc.Insertar("10", "FACTURA CONTADO", "0", "1", "1", "0", "1", "0", "0", "0", "0", "0", CStr(cuenta), emp.Usuario, emp.Codigo, "0", 0))
        Assert.True(tc.Insertar("9", "NOTA DE CREDITO", "1", "0", "0", "1", "0", "0", "0", "1", "1", "1", "", emp.Usuario, emp.Codigo, "0", 0))
        OrdenPorTipo(AddressOf inf.infTipoComprobante)
        ' Tipo 0 orders as text, so row 0 is code "10", the cash invoice type.
        Dim ds As DataSet = inf.infTipoComprobante(0)
        Dim filas As DataRowCollection = ds.Tables("Detalle").Rows
        Assert.Equal("EMPRESA " & emp.Codigo, ds.Tables("Cabecera").Rows(0)("Campo1"))
        ' Joins Campo3 and Campo6 to Campo12 into one string of eight marks, each an "X" or a
        ' single space.
        Dim marcas = Function(f As DataRow) String.Join("", {3, 6, 7, 8, 9, 10, 11, 12}.Select(Function(n) CStr(f("Campo" & n))))
        Assert.Equal("FACTURA CONTADO", filas(0)("Campo2"))
        Assert.Equal(" XX X   ", marcas(filas(0)))
        Assert.Equal({"4.1.01", "VENTAS MERCADERIAS"}, {filas(0)("Campo13"), filas(0)("Campo14")})
        Assert.Equal("X  X XXX", marcas(filas(1)))
        ' Without an account, Campo13 and Campo14 hold a single space each, unlike the empty text
        ' of InfCaja.
        Assert.Equal({" ", " "}, {filas(1)("Campo13"), filas(1)("Campo14")})
    End Sub

    <Fact>
    Public Sub InfRangoMonedaCotizacion_SoloMonedasYFechasDelRango()
        ' Currency numbers "2", "3" and "4"; the range asked below is "2" to "3", so the euro rate
        ' is left out.
        Dim dolar As Long = NuevaMoneda(emp, "2", "DOLARES", "US$", 1, 0)
        Dim real As Long = NuevaMoneda(emp, "3", "REALES", "R$", 1, 0)
        Dim euro As Long = NuevaMoneda(emp, "4", "EUROS", "E", 1, 0)
        ' Each array is currency, day as dd/MM/yyyy, collection factor and sale factor; one dollar
        ' rate falls in the month after the range.
        For Each c As Object() In {New Object() {dolar, "02/11/2026", 7000, 7100}, New Object() {dolar, "01/11/2026", 6900, 7050},
                                   New Object() {dolar, "01/12/2026", 7200, 7300}, New Object() {real, "15/11/2026", 1300, 1400},
                                   New Object() {euro, "15/11/2026", 8000, 8100}}
            ' Style 103 makes SQL Server read the text as dd/mm/yyyy.
            Ejecutar("INSERT INTO COTIZACION (CODEMPRESA, CODMONEDA, FECHAMOVIMIENTO, FACTORCOBRO, FACTORVENTA) VALUES (@p0, @p1, CONVERT(DATETIME, @p2, 103), @p3, @p4)", emp.Codigo, c(0), c(1), c(2), c(3))
        Next
        ' The four range values only feed the header; the rows are chosen by the SQL condition in
        ' the last argument, which repeats them.
        Dim ds As DataSet = inf.InfRangoMonedaCotizacion("2", "3", "01/11/2026", "30/11/2026",
            " AND M.NUMMONEDA BETWEEN '2' AND '3' AND C.FECHAMOVIMIENTO BETWEEN CONVERT(DATETIME, '01/11/2026', 103) AND CONVERT(DATETIME, '30/11/2026', 103) ")
        Dim filas As DataRowCollection = ds.Tables("Detalle").Rows
        ' Rows come ordered by currency number and then by date: the dollar rate inserted second
        ' is the earlier one and comes first.
        Assert.Equal({"2 01/11/2026", "2 02/11/2026", "3 15/11/2026"}, Campos(ds, "Campo1", "Campo3"))
        Assert.Equal({"DOLARES", 6900D, 7050D}, {filas(0)("Campo2"), filas(0)("Numero1"), filas(0)("Numero2")})
        ' Header Campo2 to Campo5 echo the range arguments as given.
        Assert.Equal({"EMPRESA " & emp.Codigo, "2", "3", "01/11/2026", "30/11/2026"}, {1, 2, 3, 4, 5}.Select(Function(n) CStr(ds.Tables("Cabecera").Rows(0)("Campo" & n))))
    End Sub

    <Fact>
    Public Sub InfTurno_OrdenaPorNumeroOCodigo()
        NuevoTurno(emp, "10", "NOCHE")
        NuevoTurno(emp, "9", "MAÑANA")
        OrdenPorTipo(AddressOf inf.infTurno)
        Dim ds As DataSet = inf.infTurno(1)
        Assert.Equal({"MAÑANA", "NOCHE"}, Campos(ds, "Campo2"))
        Assert.Equal("EMPRESA " & emp.Codigo, ds.Tables("Cabecera").Rows(0)("Campo1"))
    End Sub
End Class
