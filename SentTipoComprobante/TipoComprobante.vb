' Writes and reads rows of the TIPOCOMPROBANTE table in SQL Server. Insertar, Modificar and
' Eliminar each run their statement plus an audit entry inside one named snapshot transaction,
' then commit, or roll back and return False. DsRecorrerCodigo and DsRecorrerDescripcion fill
' DataTables kept in fields, one with a company's codes and one with a single row's details. Every
' method shares one connection and one command, opening the connection through ser and closing it
' in Finally. Before writing, zero set and account codes become a "NULL" sentinel that
' ValorNumerico turns into DBNull, and flags of -1 become 1.
Imports System.Data.SqlClient

Public Class TipoComprobante

    Dim funcion As New Funcion.Funcion
    ''' <summary>
    ''' Each write method calls this with its own command before committing, passing 1,0,0 for
    ''' insert, 0,1,0 for update and 0,0,1 for delete.
    ''' </summary>
    Dim auditoria As New SentAuditoria.Auditoria
    Dim ser As New BD.ABD

    ''' <summary>
    ''' One connection and one command serve every method; each method sets Connection and
    ''' CommandText itself, so one instance handles one call at a time.
    ''' </summary>
    Private sqlc As New SqlConnection
    Private cmd As New SqlCommand

    ''' <summary>
    ''' Holds the current write's transaction from BeginTransaction until Commit or Rollback.
    ''' </summary>
    Dim myTrans As SqlTransaction
    Dim sql As String  'Variable de sentencia sql
    ''' <summary>
    ''' Both tables are created once and returned to callers, so the next call to the same reader
    ''' clears the rows of the table a caller already holds.
    ''' </summary>
    Dim dtCodigo As New DataTable("CODIGO")
    Dim dtDescripcion As New DataTable("DESCRIPCION")
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter

    Public Function Insertar(ByVal codigo As String, ByVal descripcion As String, ByVal compras _
    As String, ByVal ventas As String, ByVal cobros As String, ByVal pagos As String, ByVal _
    inventario As String, ByVal conventa As String, ByVal concompra As String, ByVal NCredito _
    As String, ByVal NDebito As String, ByVal otros As String, ByVal codplancuenta As String, _
    ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal codComprobanteSet As String, ByVal txt As Integer) As Boolean

        ' Opening the connection and starting the transaction come before the Try, so an exception
        ' from either reaches the caller instead of returning False, and Finally does not run for
        ' it.
        ser.Abrir(sqlc)

        ' A set code of 0, empty or not a number becomes "NULL", which ValorNumerico sends as
        ' DBNull, so the column is stored as NULL rather than 0.
        If Val(codComprobanteSet) = 0 Then codComprobanteSet = "NULL"

        ' Snapshot isolation needs the database to allow it. The name is what Rollback refers to
        ' in the Catch.
        myTrans = sqlc.BeginTransaction(IsolationLevel.Snapshot, "InsertarTipoComprobante")

        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        If Val(codplancuenta) = 0 Then codplancuenta = "NULL"
        ' A flag of -1 (for example CInt(True)) is stored as 1, so Val("-1") gives "1", which
        ' ValorNumerico parses to 1D. Other values, such as 0, pass through unchanged.
        If Val(compras) = -1 Then compras = 1
        If Val(ventas) = -1 Then ventas = 1
        If Val(cobros) = -1 Then cobros = 1
        If Val(pagos) = -1 Then pagos = 1
        If Val(inventario) = -1 Then inventario = 1
        If Val(NCredito) = -1 Then NCredito = 1
        If Val(NDebito) = -1 Then NDebito = 1
        If Val(otros) = -1 Then otros = 1

        Try
            sql = ""
            ' The new key is worked out inside the same batch: with existing codes 1, 2 and 7,
            ' @CODIGO becomes 8, and an empty table gives 1. Usuario, empresa and txt are numeric,
            ' so they are concatenated rather than bound as parameters.
            sql = "DECLARE @CODIGO AS NUMERIC(18) " & _
                "SET @CODIGO = (SELECT ISNULL(MAX(CODCOMPROBANTE), 0) + 1 FROM TIPOCOMPROBANTE) " & _
                "INSERT INTO TIPOCOMPROBANTE(CODCOMPROBANTE, NUMTIPOCOMPRO, DESCOMPROBANTE, COMPRAS, VENTAS, " & _
                "COBROS, PAGOS, INVENTARIO, CONVENTAS, CONCOMPRAS, NCREDITO, NDEBITO, OTROS, CODPLANCUENTA, " & _
                "CODUSUARIO, CODEMPRESA, FECGRA, CODCOMPROBANTESET, TXT  )" & _
                " VALUES(@CODIGO, @NUMTIPOCOMPRO, @DESCOMPROBANTE, " & _
                "@COMPRAS, @VENTAS, @COBROS, @PAGOS, " & _
                "@INVENTARIO, @CONVENTAS, @CONCOMPRAS, @NCREDITO" & _
                ", @NDEBITO, @OTROS, @CODPLANCUENTA" & _
                ", " & codUsuario & ", " & codEmpresa & ", GETDATE(), @CODCOMPROBANTESET" & _
                ", " & txt & ")"

            cmd.Parameters.Clear()
            ' A Nothing code or description is stored as an empty string instead of failing.
            cmd.Parameters.AddWithValue("@NUMTIPOCOMPRO", If(codigo, ""))
            cmd.Parameters.AddWithValue("@DESCOMPROBANTE", If(descripcion, ""))
            ' ValorNumerico throws on Nothing or on text that does not parse, which the Catch
            ' turns into a rollback and a False result.
            cmd.Parameters.AddWithValue("@COMPRAS", ValorNumerico(compras))
            cmd.Parameters.AddWithValue("@VENTAS", ValorNumerico(ventas))
            cmd.Parameters.AddWithValue("@COBROS", ValorNumerico(cobros))
            cmd.Parameters.AddWithValue("@PAGOS", ValorNumerico(pagos))
            cmd.Parameters.AddWithValue("@INVENTARIO", ValorNumerico(inventario))
            cmd.Parameters.AddWithValue("@CONVENTAS", ValorNumerico(conventa))
            cmd.Parameters.AddWithValue("@CONCOMPRAS", ValorNumerico(concompra))
            cmd.Parameters.AddWithValue("@NCREDITO", ValorNumerico(NCredito))
            cmd.Parameters.AddWithValue("@NDEBITO", ValorNumerico(NDebito))
            cmd.Parameters.AddWithValue("@OTROS", ValorNumerico(otros))
            cmd.Parameters.AddWithValue("@CODPLANCUENTA", ValorNumerico(codplancuenta))
            cmd.Parameters.AddWithValue("@CODCOMPROBANTESET", ValorNumerico(codComprobanteSet))
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            ' The parameters are cleared so the audit call gets the command with no leftover
            ' values but still tied to this connection and transaction.
            cmd.Parameters.Clear()

            auditoria.InsertarTabla("Tipo de Comprobante", codigo, descripcion, 1, 0, 0, codUsuario, codEmpresa, cmd)

            ' The commit comes after the audit, so the row and its audit record are kept or
            ' discarded together.
            myTrans.Commit()

            Insertar = True
        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                ' If the rollback itself fails, that error is swallowed and the result stays
                ' False.
                myTrans.Rollback("InsertarTipoComprobante")
            Catch ex1 As Exception
                If Not myTrans.Connection Is Nothing Then
                    Insertar = False
                End If
            End Try
            Insertar = False

        Finally
            ser.Cerrar(sqlc)
        End Try
        Return Insertar
    End Function

    ''' <summary>
    ''' Updates the row whose key is codigo. Numcodigo is used only in the audit record, so
    ''' NUMTIPOCOMPRO and CODEMPRESA keep their stored values.
    ''' </summary>
    Public Function Modificar(ByVal codigo As Long, ByVal numcodigo As String, ByVal descripcion As _
    String, ByVal compras As String, ByVal ventas As String, ByVal cobros As String, ByVal pagos _
    As String, ByVal inventario As String, ByVal conventa As String, ByVal concompra As String, _
    ByVal NCredito As String, ByVal NDebito As String, ByVal otros As String, ByVal codplancuenta _
    As String, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal codComprobanteSet As String, ByVal txt As Integer) As Boolean

        ser.Abrir(sqlc)

        ' Unlike Insertar, the transaction starts before the inputs are normalized. Either order
        ' works because the normalization does not touch the database.
        myTrans = sqlc.BeginTransaction(IsolationLevel.Snapshot, "ModificarTipoComprobante")

        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        If Val(codComprobanteSet) = 0 Then codComprobanteSet = "NULL"

        If Val(codplancuenta) = 0 Then codplancuenta = "NULL"
        If Val(compras) = -1 Then compras = 1
        If Val(ventas) = -1 Then ventas = 1
        If Val(cobros) = -1 Then cobros = 1
        If Val(pagos) = -1 Then pagos = 1
        If Val(inventario) = -1 Then inventario = 1
        If Val(NCredito) = -1 Then NCredito = 1
        If Val(NDebito) = -1 Then NDebito = 1
        If Val(otros) = -1 Then otros = 1

        Try
            sql = ""
            sql = "UPDATE TIPOCOMPROBANTE SET DESCOMPROBANTE = @DESCOMPROBANTE, " & _
                "COMPRAS = @COMPRAS, VENTAS = @VENTAS, COBROS = @COBROS, " & _
                "PAGOS = @PAGOS, INVENTARIO = @INVENTARIO, CONVENTAS = @CONVENTAS" & _
                ", CONCOMPRAS = @CONCOMPRAS, NCREDITO = @NCREDITO, NDEBITO = @NDEBITO" & _
                ", OTROS = @OTROS, CODPLANCUENTA = @CODPLANCUENTA" & _
                ", CODUSUARIO = " & codUsuario & ", FECGRA = GETDATE() , CODCOMPROBANTESET = @CODCOMPROBANTESET, TXT = " & txt & _
                " WHERE CODCOMPROBANTE = " & codigo & " "
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@DESCOMPROBANTE", If(descripcion, ""))
            cmd.Parameters.AddWithValue("@COMPRAS", ValorNumerico(compras))
            cmd.Parameters.AddWithValue("@VENTAS", ValorNumerico(ventas))
            cmd.Parameters.AddWithValue("@COBROS", ValorNumerico(cobros))
            cmd.Parameters.AddWithValue("@PAGOS", ValorNumerico(pagos))
            cmd.Parameters.AddWithValue("@INVENTARIO", ValorNumerico(inventario))
            cmd.Parameters.AddWithValue("@CONVENTAS", ValorNumerico(conventa))
            cmd.Parameters.AddWithValue("@CONCOMPRAS", ValorNumerico(concompra))
            cmd.Parameters.AddWithValue("@NCREDITO", ValorNumerico(NCredito))
            cmd.Parameters.AddWithValue("@NDEBITO", ValorNumerico(NDebito))
            cmd.Parameters.AddWithValue("@OTROS", ValorNumerico(otros))
            cmd.Parameters.AddWithValue("@CODPLANCUENTA", ValorNumerico(codplancuenta))
            cmd.Parameters.AddWithValue("@CODCOMPROBANTESET", ValorNumerico(codComprobanteSet))
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            ' The audit record is written under the visible number numcodigo, not the numeric key.
            auditoria.InsertarTabla("Tipo de Comprobante", numcodigo, descripcion, 0, 1, 0, codUsuario, codEmpresa, cmd)

            myTrans.Commit()

            Modificar = True
        Catch ex As Exception
            Try
                myTrans.Rollback("ModificarTipoComprobante")
            Catch ex1 As Exception
                If Not myTrans.Connection Is Nothing Then
                    Modificar = False
                End If
            End Try
            ' Here the error is shown after the rollback, while Insertar shows it before.
            MsgBox(ex.ToString)
            Modificar = False
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return Modificar
    End Function

    ''' <summary>
    ''' Deletes by key in a transaction, with an audit record, and reports errors only through a
    ''' False result, with no message.
    ''' </summary>
    Public Function Eliminar(ByVal codigo As Long, ByVal numcodigo As String, ByVal descripcion As _
    String, ByVal codUsuario As Long, ByVal codEmpresa As Long) As Boolean

        ser.Abrir(sqlc)

        myTrans = sqlc.BeginTransaction(IsolationLevel.Snapshot, "EliminarTipoComprobante")

        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""
            sql = "DELETE FROM TIPOCOMPROBANTE WHERE CODCOMPROBANTE = " & codigo & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            auditoria.InsertarTabla("Tipo de Comprobante", numcodigo, descripcion, 0, 0, 1, codUsuario, codEmpresa, cmd)

            myTrans.Commit()

            Eliminar = True
        Catch ex As Exception
            Try
                myTrans.Rollback("EliminarTipoComprobante")
            Catch ex1 As Exception
                If Not myTrans.Connection Is Nothing Then
                    Eliminar = False
                End If
            End Try
            Eliminar = False
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return Eliminar
    End Function

    ''' <summary>
    ''' "NULL" is the sentinel set by the writers and becomes DBNull. Other text is trimmed and
    ''' parsed with the invariant culture and Float style, so " 1.5 " gives 1.5 and "1e2" gives 100,
    ''' while "1,5" or "" throws.
    ''' </summary>
    Private Function ValorNumerico(ByVal valor As String) As Object
        If valor = "NULL" Then Return DBNull.Value
        Return Decimal.Parse(valor.Trim(), System.Globalization.NumberStyles.Float, _
            System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The argument is matched against CODEMPRESA, so this returns every comprobante code of one
    ''' company.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo As Long) As DataTable

        dtCodigo.Rows.Clear()

        ser.Abrir(sqlc)

        sql = ""
        sql = "SELECT CODCOMPROBANTE FROM TIPOCOMPROBANTE WHERE CODEMPRESA = " & codigo & ""

        ' Errors are swallowed, so a failed query returns the table empty or only partly filled.
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql

            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Catch ex As Exception

        Finally
            ser.Cerrar(sqlc)
        End Try

        Return dtCodigo
    End Function

    ''' <summary>
    ''' Returns the single row whose CODCOMPROBANTE equals codigo, joined to its account and set
    ''' when they exist.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo As Long) As DataTable

        dtDescripcion.Rows.Clear()

        ser.Abrir(sqlc)

        sql = ""
        ' A NULL account or set comes back as 0, a blank or an empty string, so a zero code saved
        ' by Insertar is stored as NULL and read back here as 0.
        sql = "SELECT RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, " & _
            "RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, TC.COMPRAS AS COMPRAS, TC.VENTAS AS VENTAS, " & _
            "TC.COBROS AS COBROS, TC.PAGOS AS PAGOS, TC.INVENTARIO AS INVENTARIO, TC.CONVENTAS AS CONVENTAS, " & _
            "TC.CONCOMPRAS AS CONCOMPRAS, TC.NCREDITO AS NCREDITO, TC.NDEBITO AS NDEBITO, TC.OTROS AS OTROS, " & _
            "ISNULL(C.CODPLANCUENTA, 0) AS CODPLANCUENTA, ISNULL(RTRIM(C.NUMPLANCUENTA), ' ') AS NUMPLANCUENTA, " & _
            "ISNULL(RTRIM(C.DESPLANCUENTA), ' ') AS DESPLANCUENTA , ISNULL(CS.DESCOMPROBANTE,'') AS COMPROBANTESET, ISNULL(CS.CODCOMPROBANTESET,0) AS CODCOMPROBANTESET, ISNULL(TC.TXT, 0) AS TXT " & _
            "FROM TIPOCOMPROBANTE TC LEFT OUTER JOIN PLANCUENTAS C ON TC.CODPLANCUENTA = C.CODPLANCUENTA LEFT OUTER JOIN COMPROBANTESET CS ON CS.CODCOMPROBANTESET = TC.CODCOMPROBANTESET WHERE TC.CODCOMPROBANTE = " & codigo & ""

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql

            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch ex As Exception

        Finally
            ser.Cerrar(sqlc)
        End Try

        Return dtDescripcion
    End Function

End Class
