' What the cash movement tests (CobroFacturas, Egresos, Ingresos, CobranzaCobrador, CierreCaja) share: a register
' made by SentCaja, and plain rows for the master tables that no class of the project writes.
Friend Module MovimientosDatos
    Friend Function NuevaCaja(ByVal emp As Empresa, ByVal numero As String) As Long
        Assert.True(New SentCaja.Caja().Insertar(numero, emp.Sucursal, "", emp.Cobrador, emp.Usuario, emp.Codigo))
        Return CLng(Ejecutar("SELECT NUMCAJA FROM CAJA WHERE CODEMPRESA = @p0 AND NUMEROCAJA = @p1", emp.Codigo, numero))
    End Function

    Friend Function NuevaFormaCobro(ByVal emp As Empresa, ByVal descripcion As String) As Long
        Return NuevaFormaCobro(emp, Nothing, descripcion)
    End Function

    ' numero Nothing: "F" and the code.
    Friend Function NuevaFormaCobro(ByVal emp As Empresa, ByVal numero As String, ByVal descripcion As String) As Long
        Dim cod As Long = Nuevo("TIPOFORMACOBRO", "CODFORCOBRO")
        Ejecutar("INSERT INTO TIPOFORMACOBRO (CODFORCOBRO, CODEMPRESA, NUMFORCOBRO, DESFORCOBRO) VALUES (@p0, @p1, @p2, @p3)", cod, emp.Codigo, If(numero, "F" & cod), descripcion)
        Return cod
    End Function

    ' An income and expense type of the company; cuenta 0: none.
    Friend Function NuevoTipoEgreso(ByVal emp As Empresa, ByVal numero As String, ByVal descripcion As String, ByVal prioridad As Integer, ByVal cuenta As Long) As Long
        Dim cod As Long = Nuevo("TIPOEGRESO", "CODTIPOEGRESO")
        Ejecutar("INSERT INTO TIPOEGRESO (CODTIPOEGRESO, CODEMPRESA, NUMTIPOEGRESO, DESTIPOEGRESO, PRIORIDAD, CODPLANCUENTA, CODUSUARIO, FECGRA) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, GETDATE())", _
            cod, emp.Codigo, numero, descripcion, prioridad, If(cuenta = 0, CObj(DBNull.Value), cuenta), emp.Usuario)
        Return cod
    End Function

    ' A document type of the company, made by SentTipoComprobante; ncredito marks it as the credit-note type.
    Friend Function NuevoComprobante(ByVal emp As Empresa, ByVal numero As String, ByVal ncredito As String) As Long
        Assert.True(New SentTipoComprobante.TipoComprobante().Insertar(numero, "TIPO " & numero, "0", "0", "1", "0", "0", "0", "0", _
            ncredito, "0", "0", "", emp.Usuario, emp.Codigo, "0", 0))
        Return CLng(Ejecutar("SELECT CODCOMPROBANTE FROM TIPOCOMPROBANTE WHERE CODEMPRESA = @p0 AND NUMTIPOCOMPRO = @p1", emp.Codigo, numero))
    End Function

    ' A collector's receipt in one payment form, applied to no instalment, recorded by ZalroRex Cobranzas.Insertar_Recibo:
    ' it waits in CAJAFACTURASCREDITO to be taken into cash. Returns CODCOBRANZA.
    Friend Function NuevaCobranza(ByVal emp As Empresa, ByVal cobrador As Long, ByVal forma As Long, ByVal comprobante As Long, _
            ByVal recibo As String, ByVal importe As Decimal, ByVal fechaProceso As String) As Long
        Dim formas As DataTable = Tabla("importe,CodMoneda,CODTIPOCOBRO,cotizacion1,cotizacion2,DecimalMonedaPrincipal", New Object() {CStr(importe), emp.Moneda, forma, "1", "1", "0"})
        Dim cod As Long = New ZalroRex.Cobranzas().Insertar_Recibo(emp.Usuario, emp.Sucursal, emp.Codigo, comprobante, recibo, "0", fechaProceso, 0D, emp.Moneda, "1", "1", _
            0, cobrador, formas, Tabla("impRecibo"), Tabla("importe"), Tabla("importe"), Tabla("importe"), Tabla("importe"), 0, 0D, fechaProceso, CStr(importe), Tabla("LINEACOBRO"))
        Assert.True(cod > 0)
        Return cod
    End Function

    ' The day's pending collections (SentCobranzaCobrador's RecorrerCobranzas), all confirmed into the register's cash under one income type.
    Friend Sub TomarCobranzas(ByVal emp As Empresa, ByVal fecha As String, ByVal caja As Long, ByVal concepto As Long, ByVal turno As Long)
        Dim cobranzas As New SentCobranzaCobrador.CobranzaCobrador
        Dim dt As DataTable = Tabla(cobranzas.RecorrerCobranzas(emp.Codigo, fecha))
        dt.Columns.Add("CONFIRMAR")
        dt.Columns.Add("CODTIPOEGRESO")
        For Each f As DataRow In dt.Rows
            f("CONFIRMAR") = "Si"
            f("CODTIPOEGRESO") = concepto
        Next
        Assert.True(cobranzas.InsertarCobranzasIngresos(emp.Codigo, emp.Sucursal, emp.Usuario, fecha, caja, dt, turno))
    End Sub

    ' Two rates of the company's currency; RecorrerCotizacion must give only the later one.
    Friend Sub Cotizaciones(ByVal emp As Empresa)
        Ejecutar("INSERT INTO COTIZACION (CODEMPRESA, CODMONEDA, FECHAMOVIMIENTO, FACTORCOBRO, FACTORVENTA) VALUES (@p0, @p1, '1/11/2026', 7000, 7100)", emp.Codigo, emp.Moneda)
        Ejecutar("INSERT INTO COTIZACION (CODEMPRESA, CODMONEDA, FECHAMOVIMIENTO, FACTORCOBRO, FACTORVENTA) VALUES (@p0, @p1, '9/11/2026', 7200, 7300)", emp.Codigo, emp.Moneda)
    End Sub

    ' Reads what RecorrerCotizacion returned, closing the reader: "DESMONEDA FACTORCOBRO FACTORVENTA FECHA" per row.
    Friend Function LeerCotizacion(ByVal dr As SqlClient.SqlDataReader) As List(Of String)
        Dim filas As New List(Of String)
        Using dr
            Do While dr.Read()
                filas.Add(dr("DESMONEDA") & " " & CDec(dr("FACTORCOBRO")).ToString("0.##") & " " & CDec(dr("FACTORVENTA")).ToString("0.##") & " " & dr("FECHA"))
            Loop
        End Using
        Return filas
    End Function

    ' A table as the screens hand their grids to the jobs: the named columns (comma-separated), each typed as its
    ' value in the first row (String when there is none), and the rows.
    Friend Function Tabla(ByVal columnas As String, ByVal ParamArray filas As Object()()) As DataTable
        Dim t As New DataTable
        Dim nombres() As String = columnas.Split(","c)
        For i As Integer = 0 To nombres.Length - 1
            t.Columns.Add(nombres(i).Trim(), If(filas.Length > 0, filas(0)(i).GetType(), GetType(String)))
        Next
        For Each fila As Object() In filas
            t.Rows.Add(fila)
        Next
        Return t
    End Function

    ' Rows of an open reader as a table, the reader closed.
    Friend Function Tabla(ByVal dr As SqlClient.SqlDataReader) As DataTable
        Dim dt As New DataTable
        Using dr
            dt.Load(dr)
        End Using
        Return dt
    End Function
End Module
