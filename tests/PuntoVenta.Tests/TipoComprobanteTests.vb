''' <summary>
''' Tests for document types through SentTipoComprobante.TipoComprobante, each run against one test
''' company. NuevoTipo creates a type with Insertar and then reads its code back by the company and
''' number. The tests use Insertar, Modificar and Eliminar, then check the result through
''' DsRecorrerCodigo and DsRecorrerDescripcion and through the AUDITORIATABLA row that each change
''' must leave. NuevaCuenta is Shared so other test classes can reuse it.
''' </summary>
Public Class TipoComprobanteTests
    Private ReadOnly emp As New Empresa
    Private ReadOnly tipo As New SentTipoComprobante.TipoComprobante

    ' A ledger account of the test's company (no class of the project writes PLANCUENTAS).
    Friend Shared Function NuevaCuenta(ByVal empresa As Long, ByVal numero As String, ByVal nombre As String) As Long
        ' The code comes from Nuevo, and the row is written directly, so the account exists before
        ' Insertar or Modificar refers to it by its code.
        Dim cuenta As Long = Nuevo("PLANCUENTAS", "CODPLANCUENTA")
        Ejecutar("INSERT INTO PLANCUENTAS (CODPLANCUENTA, NUMPLANCUENTA, DESPLANCUENTA, CODEMPRESA) VALUES (@p0, @p1, @p2, @p3)", cuenta, numero, nombre, empresa)
        Return cuenta
    End Function

    ' Creates a sales document type through Insertar and returns its code.
    Private Function NuevoTipo(ByVal numero As String, ByVal cuenta As String, ByVal conjunto As String) As Long
        ' Flags passed as "-1" read back as 1 in the Insertar test. The last argument reads back
        ' as TXT (1 here, 0 when Modificar passes 0).
        Assert.True(tipo.Insertar(numero, "FACTURA " & numero, "0", "-1", "-1", "0", "-1", "0", "0", "0", "0", "0", cuenta, emp.Usuario, emp.Codigo, conjunto, 1))
        Return CLng(Ejecutar("SELECT CODCOMPROBANTE FROM TIPOCOMPROBANTE WHERE CODEMPRESA = @p0 AND NUMTIPOCOMPRO = @p1", emp.Codigo, numero))
    End Function

    <Fact>
    Public Sub Insertar_GuardaElTipo_QueDsRecorrerListaYMuestra()
        Dim cuenta As Long = NuevaCuenta(emp.Codigo, "4.1.01", "VENTAS CONTADO")
        Dim conjunto As Long = Nuevo("COMPROBANTESET", "CODCOMPROBANTESET")
        Ejecutar("INSERT INTO COMPROBANTESET (CODCOMPROBANTESET, DESCOMPROBANTE) VALUES (@p0, 'FACTURA SET')", conjunto)
        ' The highest code before the insert is taken across all companies, so the new type's code
        ' must be above any existing one, not just this company's.
        Dim antes As Long = CLng(Ejecutar("SELECT ISNULL(MAX(CODCOMPROBANTE), 0) FROM TIPOCOMPROBANTE"))
        Dim cod As Long = NuevoTipo("FC", CStr(cuenta), CStr(conjunto))
        Assert.True(cod > antes)
        ' Only one type exists for this company, so the list must hold exactly the new one.
        Dim codigos As DataTable = tipo.DsRecorrerCodigo(emp.Codigo)
        Assert.Equal(1, codigos.Rows.Count)
        ' Code columns come back as Decimal, so the expected Long is converted before comparing.
        ' Without the conversion the boxed values would not be equal.
        Assert.Equal(CDec(cod), codigos.Rows(0)("CODCOMPROBANTE"))
        Dim fila As DataRow = tipo.DsRecorrerDescripcion(cod).Rows(0)
        Assert.Equal("FC", fila("NUMTIPOCOMPRO"))
        Assert.Equal("FACTURA FC", fila("DESCOMPROBANTE"))
        Assert.Equal(0, fila("COMPRAS"))
        ' VENTAS and INVENTARIO were passed as "-1" and read back as 1.
        Assert.Equal(1, fila("VENTAS"))
        Assert.Equal(1, fila("INVENTARIO"))
        Assert.Equal(CDec(cuenta), fila("CODPLANCUENTA"))
        Assert.Equal("VENTAS CONTADO", fila("DESPLANCUENTA"))
        Assert.Equal("FACTURA SET", fila("COMPROBANTESET"))
        Assert.Equal(CDec(conjunto), fila("CODCOMPROBANTESET"))
        Assert.Equal(1, fila("TXT"))
        Assert.Equal(1, CInt(Ejecutar("SELECT COUNT(*) FROM AUDITORIATABLA WHERE FORMULARIO = 'Tipo de Comprobante' AND CODIGO = 'FC' AND DESCRIPCION = 'FACTURA FC' AND INSERTAR = 1 AND CODEMPRESA = @p0", emp.Codigo)))
    End Sub

    <Fact>
    Public Sub Modificar_CambiaElTipoYDejaSuAuditoria()
        Dim cod As Long = NuevoTipo("NC", "0", "0")
        Dim cuenta As Long = NuevaCuenta(emp.Codigo, "2.1.05", "DEVOLUCIONES")
        ' The type is created with no account and no set ("0"). Modificar then gives it an
        ' account, a new description and different flags, and passes 0 as the last argument, which
        ' reads back as TXT 0.
        Assert.True(tipo.Modificar(cod, "NC", "NOTA DE CREDITO", "0", "0", "0", "0", "-1", "0", "0", "-1", "0", "0", CStr(cuenta), emp.Usuario, emp.Codigo, "0", 0))
        Dim fila As DataRow = tipo.DsRecorrerDescripcion(cod).Rows(0)
        Assert.Equal("NOTA DE CREDITO", fila("DESCOMPROBANTE"))
        Assert.Equal(0, fila("VENTAS"))
        Assert.Equal(1, fila("NCREDITO"))
        Assert.Equal("DEVOLUCIONES", fila("DESPLANCUENTA"))
        Assert.Equal(0, fila("TXT"))
        ' The audit row is keyed by the type's number ('NC') and marked MODIFICAR.
        Assert.Equal(1, CInt(Ejecutar("SELECT COUNT(*) FROM AUDITORIATABLA WHERE FORMULARIO = 'Tipo de Comprobante' AND CODIGO = 'NC' AND MODIFICAR = 1 AND CODEMPRESA = @p0", emp.Codigo)))
    End Sub

    <Fact>
    Public Sub Eliminar_BorraElTipoYDejaSuAuditoria()
        Dim a As Long = NuevoTipo("T1", "0", "0")
        Dim b As Long = NuevoTipo("T2", "0", "0")
        ' Eliminar takes the type's number and description as well as its code. The audit row is
        ' looked up by number 'T1'.
        Assert.True(tipo.Eliminar(a, "T1", "FACTURA T1", emp.Usuario, emp.Codigo))
        Dim codigos As DataTable = tipo.DsRecorrerCodigo(emp.Codigo)
        ' T2 must survive, which shows that only the given code is deleted.
        Assert.Equal(1, codigos.Rows.Count)
        Assert.Equal(CDec(b), codigos.Rows(0)("CODCOMPROBANTE"))
        Assert.Equal(1, CInt(Ejecutar("SELECT COUNT(*) FROM AUDITORIATABLA WHERE FORMULARIO = 'Tipo de Comprobante' AND CODIGO = 'T1' AND ELIMINAR = 1 AND CODEMPRESA = @p0", emp.Codigo)))
    End Sub

    ' A ledger account that is empty or not a number is stored as no account, which reads back as 0 and blanks.
    <Fact>
    Public Sub Insertar_ConCuentaVaciaONoNumerica_GuardaSinCuenta()
        For Each cuenta As String In {"", "abc"}
            ' The numbers come out as "S" and "Sabc", so the two types do not clash.
            Dim fila As DataRow = tipo.DsRecorrerDescripcion(NuevoTipo("S" & cuenta, cuenta, "0")).Rows(0)
            Assert.Equal(0D, fila("CODPLANCUENTA"))
            ' The test expects the account number to read back as a single space and the set name
            ' as an empty string.
            Assert.Equal(" ", fila("NUMPLANCUENTA"))
            Assert.Equal("", fila("COMPROBANTESET"))
        Next
        ' Both rows, the empty account and the "abc" account, must hold NULL in the table, not 0.
        Assert.Equal(2, CInt(Ejecutar("SELECT COUNT(*) FROM TIPOCOMPROBANTE WHERE CODEMPRESA = @p0 AND CODPLANCUENTA IS NULL AND CODCOMPROBANTESET IS NULL", emp.Codigo)))
    End Sub
End Class
