''' <summary>
''' Provides create, update, delete and lookup operations for card-type rows in the SQL Server table
''' TipoTarjeta. Each method opens its own connection through ser.Abrir and closes it before
''' returning. The three write methods run a parameterized statement inside a named Snapshot
''' transaction, commit on success, and on any exception roll back and report failure through their
''' return value. Insertar and Modificar stamp the row with the current time and treat a client code
''' of 0 as "no client", storing SQL NULL. DsRecorrerDescripcion reads that NULL back as 0, so the
''' same convention holds in both directions. The connection, transaction and dataset are instance
''' fields, so every call overwrites what the previous call left in them.
''' </summary>
Public Class TipoTarjeta
    Dim sql As String
    Dim ser As New BD.ABD
    Dim max As New Funcion.Funcion



    Dim cmd As SqlClient.SqlCommand
    Dim ds As DataSet
    Dim dr As SqlClient.SqlDataReader
    Dim da As SqlClient.SqlDataAdapter
    Dim cnn As SqlClient.SqlConnection
    Dim myTrans As SqlClient.SqlTransaction
    Dim strFecha As String
    Dim formato As New System.Globalization.CultureInfo("es-PY", True)
    Dim fecha As Date
    Dim fechaGrabacion As Date

    Public Function Insertar(ByVal codtarjeta As Integer, ByVal codUsuario As Integer, ByVal codEmpresa As String, ByVal numtipotarje As String, ByVal destarjeta As String, ByVal codcliente As String, ByVal comision As String, ByVal ivacomision As String, ByVal renta As String, ByVal ivarenta As String) As Integer
        cnn = New SqlClient.SqlConnection()
        cnn = ser.Abrir()
        Dim command As SqlClient.SqlCommand
        command = cnn.CreateCommand
        ' The caller's codtarjeta is discarded and replaced by the value MaximoMas1 computes from
        ' the codtarjeta column of TipoTarjeta over the open connection. The code the method
        ' returns is therefore this computed value, not the argument.
        codtarjeta = CInt(max.MaximoMas1("codtarjeta", "TipoTarjeta", cnn))
        ' A result of 0 is turned into 1, so a stored code is never 0.
        If codtarjeta = 0 Then
            codtarjeta = 1
        End If
        '** variables para la fecha
        fechaGrabacion = Date.Parse(Now, formato)
        strFecha = CStr(fechaGrabacion)
        ' Snapshot isolation only works when the database allows it. The name given here is the
        ' one Rollback uses below.
        myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "TipoTarjetaInsertar")
        command.Connection = cnn
        command.Transaction = myTrans
        ' The string is compared numerically, so "0" matches. The "NULL" marker it becomes is
        ' checked when the parameters are built.
        If codcliente = 0 Then
            codcliente = "NULL"
        End If
        Try
            sql = ""
            sql = "INSERT INTO TipoTarjeta(codtarjeta, CODUSUARIO, CODEMPRESA, numtipotarje, " _
            & "destarjeta, FECGRA, CODCLIENTE, COMISION, IVACOMISION, RENTA, IVARENTA) " _
            & "VALUES( @codtarjeta, @codusuario, @codempresa, " _
            & "  @numtipotarje, @destarjeta, @fecgra, @codcliente, " _
            & "  @comision, @ivacomision, @renta, @ivarenta )"
            command.CommandText = sql
            command.Parameters.AddWithValue("@codtarjeta", codtarjeta)
            command.Parameters.AddWithValue("@codusuario", codUsuario)
            command.Parameters.AddWithValue("@codempresa", codEmpresa)
            command.Parameters.AddWithValue("@numtipotarje", numtipotarje)
            command.Parameters.AddWithValue("@destarjeta", destarjeta)
            command.Parameters.AddWithValue("@fecgra", strFecha)
            ' The marker is replaced by DBNull, so the column stores SQL NULL rather than the text
            ' "NULL".
            If codcliente = "NULL" Then
                command.Parameters.AddWithValue("@codcliente", DBNull.Value)
            Else
                command.Parameters.AddWithValue("@codcliente", codcliente)
            End If
            command.Parameters.AddWithValue("@comision", comision)
            command.Parameters.AddWithValue("@ivacomision", ivacomision)
            command.Parameters.AddWithValue("@renta", renta)
            command.Parameters.AddWithValue("@ivarenta", ivarenta)
            command.ExecuteNonQuery()
            myTrans.Commit()
            ' The Finally block still runs after this Return, so the connection is closed on
            ' success too.
            Return codtarjeta
        Catch ex As Exception
            Try
                myTrans.Rollback("TipoTarjetaInsertar")
            Catch ex2 As SqlClient.SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return 0
                End If
            End Try

            ' 0 signals failure to the caller, because a successful insert returns at least 1. If
            ' the rollback itself raises a SqlException, the inner handler also ends with 0.
            Return 0
        Finally
            cnn.Close()
        End Try
    End Function

    Public Function Eliminar(ByVal valor_de_la_clave_primaria As String) As Boolean
        cnn = New SqlClient.SqlConnection()
        cnn = ser.Abrir()
        Dim command As SqlClient.SqlCommand
        command = cnn.CreateCommand
        myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "EliminarTipoTarjeta")
        command.Connection = cnn
        command.Transaction = myTrans
        Try
            sql = ""
            ' The number of affected rows is not checked, so deleting a code that does not exist
            ' still returns True.
            sql = "DELETE FROM TipoTarjeta WHERE codtarjeta = @codtarjeta"
            command.CommandText = sql
            ' The key arrives as a string and is trimmed before binding. For example, " 7 " is
            ' sent as "7".
            command.Parameters.AddWithValue("@codtarjeta", valor_de_la_clave_primaria.Trim())
            command.ExecuteNonQuery()
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("EliminarTipoTarjeta")
            Catch ex2 As SqlClient.SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            cnn.Close()
        End Try
    End Function

    Public Function Modificar(ByVal codtarjeta As Integer, ByVal codUsuario As Integer, ByVal numtipotarje As String, ByVal destarjeta As String, ByVal codcliente As String, ByVal comision As String, ByVal ivacomision As String, ByVal renta As String, ByVal ivarenta As String) As Boolean
        cnn = New SqlClient.SqlConnection()
        cnn = ser.Abrir()
        Dim command As SqlClient.SqlCommand
        command = cnn.CreateCommand
        '** variables para la fecha
        fechaGrabacion = Date.Parse(Now, formato)
        strFecha = CStr(fechaGrabacion)
        myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "TipoTarjetaModificar")
        command.Connection = cnn
        command.Transaction = myTrans
        Try

            ' Same 0-to-NULL convention as Insertar. Here the comparison is inside the Try, so a
            ' client code that cannot be read as a number ends in rollback and False.
            If codcliente = 0 Then
                codcliente = "NULL"
            End If
            sql = ""

            ' codtarjeta is used only to find the row. The columns after SET are the only ones
            ' this statement changes.
            sql = "UPDATE TipoTarjeta " _
            & "SET CODUSUARIO = @codusuario, " _
            & "destarjeta = @destarjeta, " _
            & "FECGRA = @fecgra, " _
            & "CODCLIENTE = @codcliente, " _
            & "COMISION = @comision, " _
            & "IVACOMISION = @ivacomision, " _
            & "RENTA = @renta,  " _
            & "IVARENTA = @ivarenta" _
            & " WHERE codtarjeta = @codtarjeta"
            command.CommandText = sql
            command.Parameters.AddWithValue("@codusuario", codUsuario)
            command.Parameters.AddWithValue("@destarjeta", destarjeta)
            command.Parameters.AddWithValue("@fecgra", strFecha)
            If codcliente = "NULL" Then
                command.Parameters.AddWithValue("@codcliente", DBNull.Value)
            Else
                command.Parameters.AddWithValue("@codcliente", codcliente)
            End If
            command.Parameters.AddWithValue("@comision", comision)
            command.Parameters.AddWithValue("@ivacomision", ivacomision)
            command.Parameters.AddWithValue("@renta", renta)
            command.Parameters.AddWithValue("@ivarenta", ivarenta)
            command.Parameters.AddWithValue("@codtarjeta", codtarjeta)
            command.ExecuteNonQuery()

            myTrans.Commit()
            ' True only means the statement ran without error. It is also returned when no row had
            ' that codtarjeta.
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("TipoTarjetaModificar")
            Catch ex2 As SqlClient.SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            cnn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns a dataset with one table that lists only the codtarjeta values of the given company,
    ''' for a caller to step through.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal cod_empresa As Long) As DataSet
        cnn = New SqlClient.SqlConnection()
        cnn = ser.Abrir()

        da = New SqlClient.SqlDataAdapter
        da = New SqlClient.SqlDataAdapter("SELECT codtarjeta " _
                                        & "FROM TipoTarjeta " _
                                        & "WHERE CODEMPRESA = @codempresa", cnn)
        da.SelectCommand.Parameters.AddWithValue("@codempresa", cod_empresa)

        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        Return ds
    End Function


    ''' <summary>
    ''' Reads one card type by code and company. Nullable numeric columns come back as 0. The client
    ''' number and the client name, built as "APELLIDO, NOMBRE", come from correlated subqueries on
    ''' CLIENTES and default to an empty string when no client is linked.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As Long, ByVal cod_empresa As Long) As DataSet
        cnn = New SqlClient.SqlConnection()
        cnn = ser.Abrir()
        Try

            da = New SqlClient.SqlDataAdapter
            da = New SqlClient.SqlDataAdapter("SELECT RTRIM(T.destarjeta) AS destarjeta, " _
                                            & "RTRIM(T.numtipotarje) AS numtipotarje, " _
                                            & "ISNULL(T.CODCLIENTE,0) AS CODCLIENTE, " _
                                            & "ISNULL(T.COMISION, 0) AS COMISION, " _
                                            & "ISNULL(T.IVACOMISION, 0) AS IVACOMISION, " _
                                            & "ISNULL(T.RENTA, 0) AS RENTA, " _
                                            & "ISNULL(T.IVARENTA, 0) AS IVARENTA, " _
                                            & "ISNULL(RTRIM(CAST((SELECT RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE " _
                                            & "FROM CLIENTES CL WHERE CL.CODCLIENTE = T.CODCLIENTE) AS VARCHAR(10))),'')  AS NUMCLIENTE, " _
                                            & "ISNULL(rtrim(cast((SELECT RTRIM(RTRIM(CL.APELLIDO)+', '+ RTRIM(CL.NOMBRE)) AS NOMBRECLIENTE " _
                                            & "FROM CLIENTES CL WHERE CL.CODCLIENTE = T.CODCLIENTE) AS VARCHAR(40))),'') AS NOMBRECLIENTE " _
                                            & "FROM TipoTarjeta T " _
                                            & "WHERE T.codtarjeta = @codtarjeta AND T.CODEMPRESA = @codempresa ", cnn)
            da.SelectCommand.Parameters.AddWithValue("@codtarjeta", codigo_de_busqueda)
            da.SelectCommand.Parameters.AddWithValue("@codempresa", cod_empresa)

            ds = New DataSet
            da.Fill(ds)
            cnn.Close()
        Catch ex As Exception
        End Try
        ' Any exception is discarded, and ds is returned as last assigned. That can be Nothing or
        ' the result of an earlier call on this instance.
        Return ds
    End Function
End Class
