''' <summary>
''' Tests SentConfiguracion.Configuracion, whose Insertar and Modificar take the code, user and
''' company followed by 47 positional settings. Valores builds the default array, and the Insertar
''' and Modificar wrappers spread it, so each test sets only the indices it checks. Results are read
''' back through DsRecorrerDescripcion, DsRecorrerCodigo and the two Buscar readers, checking how
''' values are converted: numbers formatted, blanks and non-numbers stored as NULL and shown as "0",
''' decimal commas kept, and the save date stamped under a foreign culture.
''' </summary>
Public Class ConfiguracionTests
    Private ReadOnly emp As New Empresa
    Private ReadOnly conf As New SentConfiguracion.Configuracion

    ' The 47 settings after (code, user, company), as the screen passes them: numbers "0", texts "".
    ' 0-1 decimals, 2-3 currencies, 4-8 products, 9 CalcIva, 10 CalcDesc, 11 PorcenDesc, 12 ConCostopp,
    ' 13 Costuc, 14-23 colours, 24-29 sizes, 30 date format, 31-44 accounting flags (41 ConDebito),
    ' 45 CueDifCamPago, 46 CueDifCamCobro.
    Private Shared Function Valores() As String()
        ' Dim v(46) gives 47 elements, indices 0 through 46.
        Dim v(46) As String
        For i As Integer = 0 To 46
            ' Text settings start as "" and numeric ones as "0"; for example i = 5 and i = 30 give
            ' "", while i = 9 gives "0".
            v(i) = If((i >= 4 AndAlso i <= 8) OrElse (i >= 14 AndAlso i <= 23) OrElse i = 30, "", "0")
        Next
        Return v
    End Function

    Private Function Insertar(ByVal v() As String) As Long
        ' The leading 0 is the code passed to Insertar; the code it returns is checked to be the
        ' table's previous maximum plus one.
        Return conf.Insertar(0, CInt(emp.Usuario), emp.Codigo, v(0), v(1), v(2), v(3), v(4), v(5), v(6), v(7), v(8), v(9), v(10), v(11), v(12), v(13), _
            v(14), v(15), v(16), v(17), v(18), v(19), v(20), v(21), v(22), v(23), v(24), v(25), v(26), v(27), v(28), v(29), v(30), _
            v(31), v(32), v(33), v(34), v(35), v(36), v(37), v(38), v(39), v(40), v(41), v(42), v(43), v(44), v(45), v(46))
    End Function

    Private Function Modificar(ByVal cod As Long, ByVal v() As String) As Boolean
        Return conf.Modificar(cod, CInt(emp.Usuario), emp.Codigo, v(0), v(1), v(2), v(3), v(4), v(5), v(6), v(7), v(8), v(9), v(10), v(11), v(12), v(13), _
            v(14), v(15), v(16), v(17), v(18), v(19), v(20), v(21), v(22), v(23), v(24), v(25), v(26), v(27), v(28), v(29), v(30), _
            v(31), v(32), v(33), v(34), v(35), v(36), v(37), v(38), v(39), v(40), v(41), v(42), v(43), v(44), v(45), v(46))
    End Function

    <Fact>
    Public Sub Insertar_DevuelveElCodigo_YDsRecorrerMuestraLaConfiguracion()
        ' MONEDA1 reads back the currency's NUMMONEDA, so it is set here for the check that it
        ' shows "GS".
        Ejecutar("UPDATE MONEDA SET NUMMONEDA = 'GS' WHERE CODMONEDA = @p0", emp.Moneda)
        Dim cuenta As Long = TipoComprobanteTests.NuevaCuenta(emp.Codigo, "5.9.01", "DIFERENCIA DE CAMBIO")
        Dim v() As String = Valores()
        ' The apostrophe in "it's" checks that a text setting containing a quote is stored and
        ' read back unchanged.
        v(0) = "2" : v(1) = "3" : v(2) = CStr(emp.Moneda) : v(4) = "it's" : v(11) = "5.5" : v(24) = "10"
        v(30) = "dd/MM/yyyy" : v(41) = "7" : v(45) = CStr(cuenta)
        ' The new record must get the previous maximum plus one, or 1 on an empty table.
        Dim antes As Long = CLng(Ejecutar("SELECT ISNULL(MAX(CODCONFIGURACION), 0) FROM CONFIGURACION"))
        Dim cod As Long = Insertar(v)
        Assert.Equal(antes + 1, cod)
        Assert.Equal(Today, CDate(Ejecutar("SELECT FECGRA FROM CONFIGURACION WHERE CODCONFIGURACION = @p0", cod)).Date)
        Dim codigos As DataRowCollection = conf.DsRecorrerCodigo(emp.Codigo).Tables(0).Rows
        Assert.Equal(1, codigos.Count)
        Assert.Equal(CDec(cod), codigos(0)("CODCONFIGURACION"))
        Dim fila As DataRow = conf.DsRecorrerDescripcion(cod, emp.Codigo).Tables(0).Rows(0)
        ' CANDECIMALESIMPORTE comes back as text while CANDECIMALESCANTIDAD comes back as a
        ' number, so the asserts use different types.
        Assert.Equal("2", fila("CANDECIMALESIMPORTE"))
        Assert.Equal(3, fila("CANDECIMALESCANTIDAD"))
        Assert.Equal("GS", fila("MONEDA1"))
        Assert.Equal("", fila("MONEDA2"))
        Assert.Equal("it's", fila("PRODUCTO1"))
        ' "5.5" is read back with two decimals.
        Assert.Equal("5.50", fila("PORCENDESC"))
        Assert.Equal("10", fila("TAMANO1"))
        ' v(25) was left at "0", yet TAMANO2 reads "8".
        Assert.Equal("8", fila("TAMANO2"))
        Assert.Equal("dd/MM/yyyy", fila("FORMATOFECHA"))
        Assert.Equal("7", fila("CONNDEBITO"))
        ' v(3) and v(42), left at "0", read back as "" for MONEDA2 and as "0" for CONNCREDITO.
        Assert.Equal("0", fila("CONNCREDITO"))
        Assert.Equal(CStr(cuenta), fila("CUEDIFCAMPAGO"))
        ' The account's number and description are joined from the code saved in v(45).
        Assert.Equal("5.9.01", fila("NUMDIFCAMPAGO"))
        Assert.Equal("DIFERENCIA DE CAMBIO", fila("DesDIFCAMPAGO"))
        Assert.Equal("0", fila("CUEDIFCAMCOBRO"))
    End Sub

    <Fact>
    Public Sub Modificar_CambiaLosValores()
        Dim v() As String = Valores()
        v(0) = "2" : v(4) = "NAFTA"
        Dim cod As Long = Insertar(v)
        ' Numbers, texts and flags change in a single call, and each is checked below.
        v(0) = "0" : v(4) = "DIESEL" : v(9) = "1" : v(26) = "12" : v(42) = "4"
        Assert.True(Modificar(cod, v))
        Dim fila As DataRow = conf.DsRecorrerDescripcion(cod, emp.Codigo).Tables(0).Rows(0)
        Assert.Equal("0", fila("CANDECIMALESIMPORTE"))
        Assert.Equal("DIESEL", fila("PRODUCTO1"))
        Assert.Equal("1", fila("CALCIVA"))
        Assert.Equal("12", fila("TAMANO3"))
        Assert.Equal("4", fila("CONNCREDITO"))
    End Sub

    <Fact>
    Public Sub Eliminar_BorraLaConfiguracion()
        Dim cod As Long = Insertar(Valores())
        ' Eliminar takes the code as text; the spaces around it are accepted.
        Assert.True(conf.Eliminar(" " & cod & " "))
        Assert.Equal(0, conf.DsRecorrerCodigo(emp.Codigo).Tables(0).Rows.Count)
        Assert.Equal(0, CInt(Ejecutar("SELECT COUNT(*) FROM CONFIGURACION WHERE CODCONFIGURACION = @p0", cod)))
    End Sub

    <Fact>
    Public Sub BuscarConfiguracion_LeeLaConfiguracionConElFormatoDeCuenta()
        ' FORMATOCUENTA is stored with a trailing space and read back trimmed.
        Ejecutar("INSERT INTO CONPARAMETRO (CODEMPRESA, FORMATOCUENTA) VALUES (@p0, '9.9.99 ')", emp.Codigo)
        Dim v() As String = Valores()
        v(1) = "4" : v(5) = "GASOIL"
        Dim cod As Long = Insertar(v)
        ' BuscarConfiguracion gives an open reader, which the caller must close, hence the
        ' Finally.
        Dim dr As SqlClient.SqlDataReader = conf.BuscarConfiguracion(emp.Codigo)
        Try
            Assert.True(dr.Read())
            Assert.Equal(CDec(cod), dr("CODCONFIGURACION"))
            Assert.Equal(4, dr("CANDECIMALESCANTIDAD"))
            Assert.Equal("GASOIL", dr("PRODUCTO2"))
            Assert.Equal("9.9.99", dr("FORMATOCUENTA"))
            Assert.False(dr.Read())
        Finally
            dr.Close()
        End Try
    End Sub

    <Fact>
    Public Sub BuscarConfiguracionStock_LeeVentasConfigConCerosPorNulos()
        ' @p0 fills both CODCONFIG and CODEMPRESA; STOCKNEGATIVO and PORCIENTODESCUENTO are left
        ' NULL to check that they read back as 0.
        Ejecutar("INSERT INTO VENTASCONFIG (CODCONFIG, CODEMPRESA, VENCIMIENTOFACTURA, CLIENTE, CARGAEXPRES, RANGOTICKET) VALUES (@p0, @p0, 30, 15, 1, 500)", emp.Codigo)
        Dim dr As SqlClient.SqlDataReader = conf.BuscarConfiguracionStock(emp.Codigo)
        Try
            Assert.True(dr.Read())
            Assert.Equal(30, dr("VENCIMIENTOFACTURA"))
            ' The reader renames CLIENTE to CLIENTES and CARGAEXPRES to CARGA, and CLIENTES and
            ' RANGOTICKET come back as decimals.
            Assert.Equal(15D, dr("CLIENTES"))
            Assert.Equal(1, dr("CARGA"))
            Assert.Equal(500D, dr("RANGOTICKET"))
            Assert.Equal(0, dr("STOCKNEGATIVO"))
            Assert.Equal(0D, CDec(dr("PORCIENTODESCUENTO")))
            Assert.False(dr.Read())
        Finally
            dr.Close()
        End Try
    End Sub

    ' An empty or non-numeric number is stored as NULL, by Insertar and Modificar alike, and reads back as "0".
    <Fact>
    Public Sub ValorVacioONoNumerico_InsertarYModificarGuardanNull()
        Dim v() As String = Valores()
        ' An empty number (v(0)) and a non-numeric account code (v(45)) must both be stored as
        ' NULL.
        v(0) = "" : v(45) = "abc" : v(4) = "NAFTA"
        Dim cod As Long = Insertar(v)
        Assert.Equal(1, CInt(Ejecutar("SELECT COUNT(*) FROM CONFIGURACION WHERE CODCONFIGURACION = @p0 AND CANDECIMALESIMPORTE IS NULL AND CUEDIFCAMPAGO IS NULL", cod)))
        Dim fila As DataRow = conf.DsRecorrerDescripcion(cod, emp.Codigo).Tables(0).Rows(0)
        Assert.Equal("0", fila("CANDECIMALESIMPORTE"))
        Assert.Equal("0", fila("CUEDIFCAMPAGO"))
        Assert.Equal("", fila("DesDIFCAMPAGO"))
        ' Modificar must treat "abc" in v(1) the same way while still saving the text change in
        ' v(4).
        v(1) = "abc" : v(4) = "DIESEL"
        Assert.True(Modificar(cod, v))
        Assert.Equal("DIESEL", Ejecutar("SELECT PRODUCTO1 FROM CONFIGURACION WHERE CODCONFIGURACION = @p0", cod))
        Assert.Equal(1, CInt(Ejecutar("SELECT COUNT(*) FROM CONFIGURACION WHERE CODCONFIGURACION = @p0 AND CANDECIMALESIMPORTE IS NULL AND CANDECIMALESCANTIDAD IS NULL AND CUEDIFCAMPAGO IS NULL", cod)))
    End Sub

    ' A discount percentage with a decimal comma, as es-PY users write it, keeps its decimals.
    <Fact>
    Public Sub PorcentajeDeDescuentoConComa_GuardaSusDecimales()
        Dim v() As String = Valores()
        ' "5,5" with a decimal comma must be stored as 5.5 and read back as "5.50", and "2,25" as
        ' "2.25".
        v(11) = "5,5"
        Dim cod As Long = Insertar(v)
        Assert.Equal("5.50", conf.DsRecorrerDescripcion(cod, emp.Codigo).Tables(0).Rows(0)("PORCENDESC"))
        v(11) = "2,25"
        Assert.True(Modificar(cod, v))
        Assert.Equal("2.25", conf.DsRecorrerDescripcion(cod, emp.Codigo).Tables(0).Rows(0)("PORCENDESC"))
    End Sub

    ' On a machine with English (United States) regional settings the record is saved and stamped today.
    <Fact>
    Public Sub InsertarYModificar_ConFormatoDeFechaIngles_GuardanLaFechaDeHoy()
        Dim cod As Long
        EnCultura(New Globalization.CultureInfo("en-US"), Sub()
                                                             cod = Insertar(Valores())
                                                             Assert.Equal(Today, CDate(Ejecutar("SELECT FECGRA FROM CONFIGURACION WHERE CODCONFIGURACION = @p0", cod)).Date)
                                                             ' FECGRA is cleared so that the date asserted after
                                                             ' the culture is restored can only come from
                                                             ' Modificar.
                                                             Ejecutar("UPDATE CONFIGURACION SET FECGRA = NULL WHERE CODCONFIGURACION = @p0", cod)
                                                             Assert.True(Modificar(cod, Valores()))
                                                         End Sub)
        Assert.Equal(Today, CDate(Ejecutar("SELECT FECGRA FROM CONFIGURACION WHERE CODCONFIGURACION = @p0", cod)).Date)
    End Sub
End Class
