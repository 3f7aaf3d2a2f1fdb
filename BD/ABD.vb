' Opens and closes the connections to the database. The connection string is the one named "BD"
' in the calling program's .config file (<connectionStrings>).
Public Class ABD
    Private cadena As String

    Public Sub Leer()
        cadena = ConfigurationManager.ConnectionStrings("BD").ConnectionString
    End Sub

    Public Function Abrir() As SqlClient.SqlConnection
        Dim cnn As New SqlClient.SqlConnection
        Abrir(cnn)
        Return cnn
    End Function

    Public Sub Abrir(ByRef cnn As SqlClient.SqlConnection)
        If cnn Is Nothing Then cnn = New SqlClient.SqlConnection
        If cnn.State = ConnectionState.Open Then Exit Sub
        If cadena Is Nothing Then Leer()
        If cnn.ConnectionString = "" Then cnn.ConnectionString = cadena
        cnn.Open()
    End Sub

    Public Sub Cerrar(ByRef cnn As SqlClient.SqlConnection)
        If cnn IsNot Nothing AndAlso cnn.State <> ConnectionState.Closed Then cnn.Close()
    End Sub
End Class
