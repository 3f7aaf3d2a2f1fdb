' What the report tests share: an Informes of one company, master rows, and the Detalle columns read back.
Friend Module InformesDatos
    Friend Function NuevoInforme(ByVal emp As Empresa) As TalnoTec.Informes
        Dim inf As New TalnoTec.Informes
        inf.empCodigo = emp.Codigo
        inf.empDescripcion = "EMPRESA " & emp.Codigo
        Return inf
    End Function

    ' The given columns of each Detalle row, joined by a space (a null column as "").
    Friend Function Campos(ByVal ds As DataSet, ByVal ParamArray columnas() As String) As String()
        Return ds.Tables("Detalle").Rows.Cast(Of DataRow).Select(
            Function(f) String.Join(" ", columnas.Select(Function(c) If(IsDBNull(f(c)), "", CStr(f(c)))))).ToArray()
    End Function

    ' Inserts a row whose first value (@p0) is the table's next code, and returns that code.
    Friend Function NuevoCodigo(ByVal tabla As String, ByVal campo As String, ByVal sql As String, ByVal ParamArray valores() As Object) As Long
        Dim codigo As Long = Nuevo(tabla, campo)
        Ejecutar(sql, New Object() {codigo}.Concat(valores).ToArray())
        Return codigo
    End Function

    Friend Function NuevaCuenta(ByVal emp As Empresa, ByVal numero As String, ByVal descripcion As String) As Long
        Return NuevoCodigo("PLANCUENTAS", "CODPLANCUENTA", "INSERT INTO PLANCUENTAS (CODPLANCUENTA, CODEMPRESA, NUMPLANCUENTA, DESPLANCUENTA) VALUES (@p0, @p1, @p2, @p3)",
                           emp.Codigo, numero, descripcion)
    End Function

    Friend Function NuevoTipoEgreso(ByVal emp As Empresa, ByVal numero As String, ByVal descripcion As String, ByVal prioridad As Integer, ByVal cuenta As Long) As Long
        Return NuevoCodigo("TIPOEGRESO", "CODTIPOEGRESO", "INSERT INTO TIPOEGRESO (CODTIPOEGRESO, CODEMPRESA, NUMTIPOEGRESO, DESTIPOEGRESO, PRIORIDAD, CODPLANCUENTA, CODUSUARIO, FECGRA) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, GETDATE())",
                           emp.Codigo, numero, descripcion, prioridad, If(cuenta = 0, CObj(DBNull.Value), cuenta), emp.Usuario)
    End Function

    Friend Function NuevaMoneda(ByVal emp As Empresa, ByVal numero As String, ByVal descripcion As String, ByVal simbolo As String, ByVal decimales As Integer, ByVal prioridad As Integer) As Long
        Return NuevoCodigo("MONEDA", "CODMONEDA", "INSERT INTO MONEDA (CODMONEDA, CODEMPRESA, NUMMONEDA, DESMONEDA, SIMBOLO, DECIMALES, PRIORIDAD) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                           emp.Codigo, numero, descripcion, simbolo, decimales, prioridad)
    End Function

    Friend Function NuevaFormaCobro(ByVal emp As Empresa, ByVal numero As String, ByVal descripcion As String) As Long
        Return NuevoCodigo("TIPOFORMACOBRO", "CODFORCOBRO", "INSERT INTO TIPOFORMACOBRO (CODFORCOBRO, CODEMPRESA, NUMFORCOBRO, DESFORCOBRO, FECGRA) VALUES (@p0, @p1, @p2, @p3, GETDATE())",
                           emp.Codigo, numero, descripcion)
    End Function

    Friend Function NuevoTurno(ByVal emp As Empresa, ByVal numero As String, ByVal descripcion As String) As Long
        Return NuevoCodigo("TURNO", "CODTURNO", "INSERT INTO TURNO (CODTURNO, CODEMPRESA, NUMTURNO, DESTURNO, INDICE) VALUES (@p0, @p1, @p2, @p3, 1)",
                           emp.Codigo, numero, descripcion)
    End Function
End Module
