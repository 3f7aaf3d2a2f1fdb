''' <summary>
''' Tests for card types through SentTipoTarjeta.TipoTarjeta. Each test writes its own clients,
''' inserts cards, and then reads them back through DsRecorrerDescripcion or DsRecorrerCodigo. Both
''' read methods return a DataSet, and the rows are taken from its first table.
''' </summary>
Public Class TipoTarjetaTests
    Private ReadOnly emp As New Empresa
    Private ReadOnly tarjeta As New SentTipoTarjeta.TipoTarjeta

    ' A client of the test's company (no class of the project writes CLIENTES).
    Private Function NuevoCliente(ByVal numero As String, ByVal apellido As String, ByVal nombre As String) As Long
        Dim cod As Long = Nuevo("CLIENTES", "CODCLIENTE")
        Ejecutar("INSERT INTO CLIENTES (CODCLIENTE, NUMCLIENTE, APELLIDO, NOMBRE, CODEMPRESA) VALUES (@p0, @p1, @p2, @p3, @p4)", cod, numero, apellido, nombre, emp.Codigo)
        Return cod
    End Function

    <Fact>
    Public Sub Insertar_DevuelveElCodigo_YDsRecorrerDescripcionTraeElCliente()
        ' The surname carries a trailing space, which the test expects to be trimmed in
        ' NOMBRECLIENTE, giving "BANCO, VISA".
        Dim cliente As Long = NuevoCliente("C-77", "BANCO ", "VISA")
        Dim antes As Long = CLng(Ejecutar("SELECT ISNULL(MAX(CODTARJETA), 0) FROM TIPOTARJETA"))
        ' Insertar returns the new code as an Integer, and the test expects it to be the
        ' table-wide maximum plus one. Client, commission and VAT on commission are passed as
        ' strings: "3.5" must read back as 3.5.
        Dim cod As Integer = tarjeta.Insertar(0, CInt(emp.Usuario), CStr(emp.Codigo), "VS", "VISA CREDITO", CStr(cliente), "3.5", "10", "1", "0")
        Assert.Equal(antes + 1, cod)
        ' FECGRA is compared by date only, against today's date.
        Assert.Equal(Today, CDate(Ejecutar("SELECT FECGRA FROM TIPOTARJETA WHERE CODTARJETA = @p0", cod)).Date)
        Dim fila As DataRow = tarjeta.DsRecorrerDescripcion(cod, emp.Codigo).Tables(0).Rows(0)
        Assert.Equal("VISA CREDITO", fila("destarjeta"))
        Assert.Equal("VS", fila("numtipotarje"))
        Assert.Equal(CDec(cliente), fila("CODCLIENTE"))
        Assert.Equal(3.5D, CDec(fila("COMISION")))
        Assert.Equal(10D, CDec(fila("IVACOMISION")))
        Assert.Equal("C-77", fila("NUMCLIENTE"))
        Assert.Equal("BANCO, VISA", fila("NOMBRECLIENTE"))
    End Sub

    <Fact>
    Public Sub Modificar_CambiaLaTarjetaYQuitaElCliente()
        Dim cod As Integer = tarjeta.Insertar(0, CInt(emp.Usuario), CStr(emp.Codigo), "MC", "MASTER", CStr(NuevoCliente("C-1", "A", "B")), "2", "0", "0", "0")
        ' Modificar is passed "XX" as the number, but the test expects the number to stay "MC".
        ' Passing client "0" removes the client, which reads back as 0 with blank number and name.
        Assert.True(tarjeta.Modificar(cod, CInt(emp.Usuario), "XX", "MASTERCARD DEBITO", "0", "1.25", "0", "0.5", "0"))
        Dim fila As DataRow = tarjeta.DsRecorrerDescripcion(cod, emp.Codigo).Tables(0).Rows(0)
        Assert.Equal("MASTERCARD DEBITO", fila("destarjeta"))
        Assert.Equal("MC", fila("numtipotarje"))
        Assert.Equal(0D, fila("CODCLIENTE"))
        Assert.Equal(1.25D, CDec(fila("COMISION")))
        Assert.Equal(0.5D, CDec(fila("RENTA")))
        Assert.Equal("", fila("NUMCLIENTE"))
        Assert.Equal("", fila("NOMBRECLIENTE"))
    End Sub

    <Fact>
    Public Sub Eliminar_BorraLaTarjeta_YDsRecorrerCodigoListaLasDemas()
        Dim a As Integer = tarjeta.Insertar(0, CInt(emp.Usuario), CStr(emp.Codigo), "T1", "UNO", "0", "0", "0", "0", "0")
        Dim b As Integer = tarjeta.Insertar(0, CInt(emp.Usuario), CStr(emp.Codigo), "T2", "DOS", "0", "0", "0", "0", "0")
        ' The code is passed as text with spaces around it, and Eliminar must still delete card a.
        Assert.True(tarjeta.Eliminar(" " & a & " "))
        Dim filas As DataRowCollection = tarjeta.DsRecorrerCodigo(emp.Codigo).Tables(0).Rows
        Assert.Equal(1, filas.Count)
        ' Only card b remains in the company's list.
        Assert.Equal(CDec(b), filas(0)("codtarjeta"))
    End Sub
End Class
