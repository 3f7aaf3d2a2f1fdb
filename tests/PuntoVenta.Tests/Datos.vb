' What the tests share: plain statements through BD.ABD for the master rows that no class of the
' project writes, and a closer for the message boxes that the code shows on an error.
Friend Module Datos
    ' Message boxes closed so far: MsgBox is modal, so a watcher thread closes every open form.
    Friend Mensajes As Integer
    Private ReadOnly vigilante As Threading.Thread = Vigilar()

    Private Function Vigilar() As Threading.Thread
        ' One form made and disposed here first: a watcher that reached Application.OpenForms before any form
        ' existed made the first message box fail now and then.
        Call New Windows.Forms.Form().Dispose()
        Dim hilo As New Threading.Thread(
            Sub()
                Do
                    Threading.Thread.Sleep(200)
                    For Each f As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList()
                        Threading.Interlocked.Increment(Mensajes)
                        f.BeginInvoke(New Action(AddressOf f.Close))
                    Next
                Loop
            End Sub)
        hilo.IsBackground = True
        hilo.Start()
        Return hilo
    End Function

    ' Runs sql with @p0, @p1... bound to valores and returns the first row it gives (Nothing when there is none).
    Friend Function Fila(ByVal sql As String, ByVal ParamArray valores() As Object) As DataRow
        Dim ser As New BD.ABD
        Dim cnn As SqlClient.SqlConnection = ser.Abrir()
        Try
            Dim cmd As New SqlClient.SqlCommand(sql, cnn)
            For i As Integer = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, valores(i))
            Next
            Dim dt As New DataTable
            dt.Load(cmd.ExecuteReader())
            Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0))
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

    ' The first column of the first row that sql gives.
    Friend Function Ejecutar(ByVal sql As String, ByVal ParamArray valores() As Object) As Object
        Dim f As DataRow = Fila(sql, valores)
        Return If(f Is Nothing, Nothing, f(0))
    End Function

    ' Runs accion five times on emptied connection pools and gives how many more connections to the database
    ' this process holds open after it: five (less any that a garbage collection hands back to the pool) when a
    ' job leaves its connection open, no more than the pool keeps (one, two for a job that has two open at
    ' once) when it closes it.
    Friend Function ConexionesDejadas(ByVal accion As Action) As Integer
        SqlClient.SqlConnection.ClearAllPools()
        Dim antes As Integer = ConexionesAbiertas()
        For i As Integer = 1 To 5
            accion()
        Next
        Return ConexionesAbiertas() - antes
    End Function

    ' Established connections to the configured server's port, from the machine's TCP table.
    Private Function ConexionesAbiertas() As Integer
        Dim origen As String = New SqlClient.SqlConnectionStringBuilder(Configuration.ConfigurationManager.ConnectionStrings("BD").ConnectionString).DataSource
        Dim puerto As String = ":" & Hex(CInt(origen.Split(","c)(1))).PadLeft(4, "0"c)
        Return IO.File.ReadAllLines("/proc/net/tcp").Skip(1).Select(Function(l) l.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)) _
            .Count(Function(f) f(2).EndsWith(puerto) AndAlso f(3) = "01")
    End Function

    ' Another till mid-save: sql (with @p0, @p1...) runs in a transaction of its own, committed a second after accion
    ' has started here; a job that reads its next code inside its own transaction waits for that commit.
    Friend Sub MientrasOtraCajaGuarda(ByVal accion As Action, ByVal sql As String, ByVal ParamArray valores() As Object)
        Dim ser As New BD.ABD
        Dim cnn As SqlClient.SqlConnection = ser.Abrir()
        Dim tr As SqlClient.SqlTransaction = cnn.BeginTransaction()
        Dim cmd As New SqlClient.SqlCommand(sql, cnn, tr)
        For i As Integer = 0 To valores.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, valores(i))
        Next
        cmd.ExecuteNonQuery()
        Dim hilo As New Threading.Thread(Sub()
                                             Threading.Thread.Sleep(1000)
                                             tr.Commit()
                                         End Sub)
        hilo.Start()
        Try
            accion()
        Finally
            hilo.Join()
            ser.Cerrar(cnn)
        End Try
    End Sub

    ' Runs accion under another culture and gives the test back its own (the users' es-PY).
    Friend Sub EnCultura(ByVal cultura As Globalization.CultureInfo, ByVal accion As Action)
        Dim antes As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = cultura
        Try
            accion()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = antes
        End Try
    End Sub

    ' The next free code of a table, so every test makes rows of its own.
    Friend Function Nuevo(ByVal tabla As String, ByVal campo As String) As Long
        Return CLng(Ejecutar("SELECT ISNULL(MAX(" & campo & "), 0) + 1 FROM " & tabla))
    End Function

    ' A company with one branch, collector, user and currency of its own.
    Friend Class Empresa
        Public Codigo, Sucursal, Cobrador, Usuario, Moneda As Long

        Sub New()
            Codigo = Nuevo("EMPRESA", "CODEMPRESA")
            Ejecutar("INSERT INTO EMPRESA (CODEMPRESA, NOMFANTASIA) VALUES (@p0, @p1)", Codigo, "EMPRESA " & Codigo)
            Sucursal = Nuevo("SUCURSAL", "CODSUCURSAL")
            Ejecutar("INSERT INTO SUCURSAL (CODSUCURSAL, NUMSUCURSAL, DESSUCURSAL, CODEMPRESA) VALUES (@p0, @p1, @p2, @p3)", _
                Sucursal, CStr(Sucursal), "CENTRAL " & Sucursal, Codigo)
            Cobrador = Nuevo("COBRADOR", "CODCOBRADOR")
            Ejecutar("INSERT INTO COBRADOR (CODCOBRADOR, NUMCOBRADOR, DESCOBRADOR, CODEMPRESA) VALUES (@p0, @p1, @p2, @p3)", _
                Cobrador, CStr(Cobrador), "COBRADOR " & Cobrador, Codigo)
            Usuario = Nuevo("USUARIO", "CODUSUARIO")
            Ejecutar("INSERT INTO USUARIO (CODUSUARIO, DESUSUARIO, CODEMPRESA) VALUES (@p0, @p1, @p2)", Usuario, "USUARIO " & Usuario, Codigo)
            Moneda = Nuevo("MONEDA", "CODMONEDA")
            Ejecutar("INSERT INTO MONEDA (CODMONEDA, DESMONEDA, CODEMPRESA) VALUES (@p0, @p1, @p2)", Moneda, "GUARANIES", Codigo)
        End Sub
    End Class
End Module
