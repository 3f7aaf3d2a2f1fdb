' Audit trail: each write of the other parts leaves a row here, written through the caller's own
' command, so it is part of the caller's transaction and goes with its rollback.
Public Class Auditoria
    ' Insert flag that the cash income screens pass for their movements.
    Public Const IngresoCajas As Integer = 1

    ''' <summary>
    ''' Writes one AUDITORIATABLA row on the caller's command, so cmd must already carry its
    ''' connection and open transaction. TipoComprobante passes the flags 1,0,0 for an insert, 0,1,0
    ''' for a change and 0,0,1 for a delete. CommandText is left holding this INSERT, so a caller
    ''' that runs cmd again must set its own text first.
    ''' </summary>
    Public Sub InsertarTabla(ByVal formulario As String, ByVal codigo As String, ByVal descripcion As String, _
            ByVal insertar As Integer, ByVal modificar As Integer, ByVal eliminar As Integer, _
            ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal cmd As SqlClient.SqlCommand)
        ' FECGRA comes from the server clock through GETDATE(). Every name carries the @AUD_
        ' prefix so it cannot clash with parameters the caller leaves on the same command.
        cmd.CommandText = "INSERT INTO AUDITORIATABLA (FORMULARIO, CODIGO, DESCRIPCION, INSERTAR, MODIFICAR, ELIMINAR, CODUSUARIO, CODEMPRESA, FECGRA) " & _
            "VALUES (@AUD_FORMULARIO, @AUD_CODIGO, @AUD_DESCRIPCION, @AUD_INSERTAR, @AUD_MODIFICAR, @AUD_ELIMINAR, @AUD_CODUSUARIO, @AUD_CODEMPRESA, GETDATE())"
        Ejecutar(cmd, "@AUD_FORMULARIO", formulario, "@AUD_CODIGO", codigo, "@AUD_DESCRIPCION", descripcion, "@AUD_INSERTAR", insertar, _
            "@AUD_MODIFICAR", modificar, "@AUD_ELIMINAR", eliminar, "@AUD_CODUSUARIO", codUsuario, "@AUD_CODEMPRESA", codEmpresa)
    End Sub

    ''' <summary>
    ''' Every movement value arrives as text and is bound as a string, so dates, rates and amounts
    ''' are stored in whatever format the caller produced.
    ''' </summary>
    Public Sub InsertarMovimiento(ByVal formulario As String, ByVal sucursal As String, ByVal comprobante As String, _
            ByVal numero As String, ByVal moneda As String, ByVal cotizacion1 As String, ByVal cotizacion2 As String, _
            ByVal fecha1 As String, ByVal fecha2 As String, ByVal observacion As String, ByVal importe As String, _
            ByVal cantidad As String, ByVal insertar As Integer, ByVal modificar As Integer, ByVal eliminar As Integer, _
            ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal cmd As SqlClient.SqlCommand)
        cmd.CommandText = "INSERT INTO AUDITORIAMOVIMIENTO (FORMULARIO, SUCURSAL, COMPROBANTE, NUMERO, MONEDA, COTIZACION1, COTIZACION2, " & _
            "FECHA1, FECHA2, OBSERVACION, IMPORTE, CANTIDAD, INSERTAR, MODIFICAR, ELIMINAR, CODUSUARIO, CODEMPRESA, FECGRA) " & _
            "VALUES (@AUD_FORMULARIO, @AUD_SUCURSAL, @AUD_COMPROBANTE, @AUD_NUMERO, @AUD_MONEDA, @AUD_COTIZACION1, @AUD_COTIZACION2, " & _
            "@AUD_FECHA1, @AUD_FECHA2, @AUD_OBSERVACION, @AUD_IMPORTE, @AUD_CANTIDAD, @AUD_INSERTAR, @AUD_MODIFICAR, @AUD_ELIMINAR, @AUD_CODUSUARIO, @AUD_CODEMPRESA, GETDATE())"
        Ejecutar(cmd, "@AUD_FORMULARIO", formulario, "@AUD_SUCURSAL", sucursal, "@AUD_COMPROBANTE", comprobante, "@AUD_NUMERO", numero, _
            "@AUD_MONEDA", moneda, "@AUD_COTIZACION1", cotizacion1, "@AUD_COTIZACION2", cotizacion2, "@AUD_FECHA1", fecha1, "@AUD_FECHA2", fecha2, _
            "@AUD_OBSERVACION", observacion, "@AUD_IMPORTE", importe, "@AUD_CANTIDAD", cantidad, "@AUD_INSERTAR", insertar, _
            "@AUD_MODIFICAR", modificar, "@AUD_ELIMINAR", eliminar, "@AUD_CODUSUARIO", codUsuario, "@AUD_CODEMPRESA", codEmpresa)
    End Sub

    ' Runs the audit insert on the caller's command with the given name/value pairs, then takes
    ' its own parameters off the command again.
    Private Sub Ejecutar(ByVal cmd As SqlClient.SqlCommand, ByVal ParamArray valores() As Object)
        For i As Integer = 0 To valores.Length - 1 Step 2
            ' valores must hold name, value pairs, so an odd length makes valores(i + 1) run past
            ' the end and throw before the insert. A Nothing string becomes "", so those columns
            ' get an empty string rather than NULL.
            cmd.Parameters.AddWithValue(valores(i), If(valores(i + 1), ""))
        Next
        Try
            ' The Finally removes the added names even when the INSERT throws, so the caller's
            ' command keeps only its own parameters, and the exception still reaches the caller's
            ' Catch, which rolls back.
            cmd.ExecuteNonQuery()
        Finally
            For i As Integer = 0 To valores.Length - 1 Step 2
                cmd.Parameters.RemoveAt(valores(i))
            Next
        End Try
    End Sub
End Class
