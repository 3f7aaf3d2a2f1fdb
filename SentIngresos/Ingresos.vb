' Records and deletes cash-register income entries (CAJAINGRESOS) and reads them back as data
' sets, a data reader or a joined receipt string. Each method opens its own connection through
' ser.Abrir and hands it back to ser.Cerrar, except RecorrerCotizacion, whose reader carries the
' open connection to the caller. Insertar and Eliminar run their writes and the audit entry on a
' single SqlCommand bound to a single transaction, so a failure in either rolls both back. The
' connection, transaction, SQL text and adapter live in class fields that every call overwrites,
' so they describe only the most recent call.
Imports BD.ABD
Imports Funcion.Funcion
Imports sentAuditoria.Auditoria

Public Class Ingresos
    ' Instanciamos los objetos 
    Dim ser As New BD.ABD
    Dim max As New Funcion.Funcion
    Dim sentfuncion As New Funcion.Funcion
    Dim auditoria As New sentAuditoria.Auditoria
    Dim sql As String
    ''' <summary>
    ''' Set by Insertar and Eliminar when they begin; the Catch blocks roll back through this field.
    ''' </summary>
    Dim myTrans As SqlClient.SqlTransaction
    Dim cmd As SqlClient.SqlCommand
    Dim ds As DataSet
    Dim dr As SqlClient.SqlDataReader
    Dim da As SqlClient.SqlDataAdapter
    Dim cnn As SqlClient.SqlConnection
    Dim strFecha, strCotizacion1, strCotizacion2, strImporte As String
    Dim formato As New System.Globalization.CultureInfo("es-PY", True)
    Dim fecha, b As DateTime

    ''' <summary>
    ''' Returns True only after the row and its audit entry are committed. Any error after the
    ''' transaction starts rolls back and returns False. Errors while opening the connection or
    ''' starting the transaction happen before the Try and reach the caller.
    ''' </summary>
    Public Function Insertar(
   ByVal tipoEgreso As Long,
   ByVal fechaIngreso As String,
   ByVal codMoneda As Long,
   ByVal cotizacion1 As String,
   ByVal cotizacion2 As String,
   ByVal importe As String,
   ByVal numCaja As Long,
   ByVal codSucursal As Long,
   ByVal observacion As String,
   ByVal codUsuario As Long,
   ByVal codEmpresa As Long,
   ByVal codForCobro As Long,
   ByVal codTurno As Long) As Boolean

        Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cnn = New SqlClient.SqlConnection
        '******inserciones
        cnn = ser.Abrir()

        ' The name given here is the one passed to Rollback in the Catch block, so rolling back by
        ' name undoes the whole transaction.
        Me.myTrans = Me.cnn.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarIngreso")
        command.Connection = Me.cnn
        command.Transaction = Me.myTrans
        Try
            ' The new CODINGRESO is read inside the transaction, with the table locked until it
            ' ends, so two tills saving at the same time get different codes.
            command.CommandText = "SELECT ISNULL(MAX(CODINGRESO), 0) + 1 FROM CAJAINGRESOS WITH (UPDLOCK, HOLDLOCK)"
            ' On an empty table ISNULL turns the NULL maximum into 0, so the first code is 1. If
            ' the highest code is 41, the new code is 42.
            Dim codIngreso As Long = command.ExecuteScalar()
            sql = ""
            ' Ids and codes are written into the text as numbers, and TIPOINGRESO is fixed at 1,
            ' which is the type DsRecorrerCodigo filters on. The subquery finds NUMAPERTURA by
            ' shift, till and date. It yields NULL when no opening matches, and the insert fails
            ' if more than one matches.
            sql = "INSERT INTO CAJAINGRESOS(CODINGRESO, TIPOINGRESO, CODTIPOEGRESO, CODUSUARIO, CODEMPRESA, NUMCAJA, CODMONEDA, " & _
                  "COTIZACION1, COTIZACION2, IMPORTE, FECINGRESO, FECGRA, OBSERVACION, CODFORCOBRO, " & _
                  "CODTURNO, NUMAPERTURA) VALUES(" & codIngreso & ", 1, " & tipoEgreso & ", " & _
                  codUsuario & ", " & codEmpresa & ", " & numCaja & ", " & codMoneda & ", @COTIZACION1, " & _
                  "@COTIZACION2, @IMPORTE, @FECINGRESO, GETDATE(), " & _
                  "@OBSERVACION, " & codForCobro & ", " & codTurno & ", " & _
                  "(SELECT NUMAPERTURA FROM CAJAAPERTURA WHERE CODTURNO = @CODTURNO AND NUMCAJA = @NUMCAJA AND FECAPERTURA = @FECINGRESO))"

            command.CommandText = sql
            ' Nothing becomes an empty string, and all five values are passed as strings for SQL
            ' Server to convert. @FECINGRESO is used both as the income date and to match the
            ' opening date.
            command.Parameters.AddWithValue("@COTIZACION1", If(cotizacion1, ""))
            command.Parameters.AddWithValue("@COTIZACION2", If(cotizacion2, ""))
            command.Parameters.AddWithValue("@IMPORTE", If(importe, ""))
            command.Parameters.AddWithValue("@FECINGRESO", If(fechaIngreso, ""))
            command.Parameters.AddWithValue("@OBSERVACION", If(observacion, ""))
            ' The register's opening of that shift and day, which CierreCaja closes by.
            command.Parameters.AddWithValue("@CODTURNO", codTurno)
            command.Parameters.AddWithValue("@NUMCAJA", numCaja)
            command.ExecuteNonQuery()
            ' Clearing the parameters leaves the command, still bound to the open transaction,
            ' empty for the audit call that reuses it.
            command.Parameters.Clear()

            'AUDITORIA ********************
            auditoria.InsertarMovimiento("Caja - Ingreso", "CAJA Nro.: " & _
                                      sentfuncion.Descripcion_Tabla("NUMEROCAJA", _
                                      "CAJA", "NUMCAJA", numCaja, codEmpresa), _
                                      "Concepto: " & sentfuncion.Descripcion_Tabla("DESTIPOEGRESO", _
                                      "TIPOEGRESO", "CODTIPOEGRESO", tipoEgreso, codEmpresa), _
                                       codIngreso, _
                                       sentfuncion.Descripcion_Tabla("DESMONEDA", _
                                      "MONEDA", "CODMONEDA", codMoneda, codEmpresa), _
                 cotizacion1, cotizacion2, fechaIngreso, fechaIngreso, observacion, importe, "", IngresoCajas, 0, 0, _
                 codUsuario, codEmpresa, command)

            '******************************
            Me.myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                ' If the rollback itself throws, both paths still return False.
                myTrans.Rollback("InsertarIngreso")
            Catch e As Exception
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ' Runs on success and on failure, after the Return values are set.
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Returns True after the income row is deleted and the deletion is audited in one transaction.
    ''' The remaining parameters only describe the deleted entry in the audit record.
    ''' </summary>
    Public Function Eliminar(
   ByVal codIngreso As Long,
   ByVal tipoEgreso As Long,
   ByVal fechaIngreso As String,
   ByVal codMoneda As Long,
   ByVal cotizacion1 As String,
   ByVal cotizacion2 As String,
   ByVal importe As String,
   ByVal numCaja As Long,
   ByVal codSucursal As Long,
   ByVal observacion As String,
   ByVal codusuario As Long,
   ByVal codempresa As Long) As Boolean

        Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir()
        Me.myTrans = Me.cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarIngreso")
        command.Connection = Me.cnn
        command.Transaction = Me.myTrans
        Try
            sql = ""
            ' A result greater than zero is treated as meaning that credit-invoice rows still
            ' point to this income.
            Dim existeIng As Long = max.Maximo("CODINGRESO", "CAJAFACTURASCREDITO WHERE CODINGRESO = " & _
                                                                 codIngreso & "")
            If existeIng > 0 Then
                ' The link is cleared before the delete in the same batch, so invoices stay in
                ' place without a reference to the deleted income.
                sql = "UPDATE CAJAFACTURASCREDITO SET CODINGRESO = NULL WHERE CODINGRESO = " & codIngreso & " "
            End If

            ' For code 15 with linked invoices the batch reads "UPDATE CAJAFACTURASCREDITO SET
            ' CODINGRESO = NULL WHERE CODINGRESO = 15 DELETE FROM CAJAINGRESOS WHERE CODINGRESO =
            ' 15 ". Without linked invoices only the DELETE runs.
            sql = sql & "DELETE FROM CAJAINGRESOS WHERE CODINGRESO = " & codIngreso & " "

            command.CommandText = sql
            ' Both statements run as one batch inside the transaction, so a failure in either
            ' rolls back the other.
            command.ExecuteNonQuery()
            'AUDITORIA ********************
            auditoria.InsertarMovimiento("Caja - Ingreso", "CAJA Nro.: " & _
                                      sentfuncion.Descripcion_Tabla("NUMEROCAJA", _
                                      "CAJA", "NUMCAJA", numCaja, codempresa), _
                                      "Concepto: " & sentfuncion.Descripcion_Tabla("DESTIPOEGRESO", _
                                      "TIPOEGRESO", "CODTIPOEGRESO", tipoEgreso, codempresa), _
                                       codIngreso, _
                                       sentfuncion.Descripcion_Tabla("DESMONEDA", _
                                      "MONEDA", "CODMONEDA", codMoneda, codempresa), _
                 cotizacion1, cotizacion2, fechaIngreso, fechaIngreso, observacion, importe, "", IngresoCajas, 0, 0, _
                 codusuario, codempresa, command)

            '******************************
            Me.myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("EliminarIngreso")
            Catch e As Exception
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False

        Finally
            ser.Cerrar(cnn)
        End Try
    End Function


    '*********************************///
    'DATASET LLENA GRILLA DE CODIGOS///
    '*********************************///
    Public Function DsRecorrerCodigo(ByVal numcaja As Long, ByVal codEmpresa As Long, ByVal codTurno As Long) As DataSet
        ' There is no Try here, so a failing query reaches the caller without Cerrar being called.
        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir
        da = New SqlClient.SqlDataAdapter
        sql = ""
        ' Returns one CODINGRESO column with the codes of type-1 entries for the company, till and
        ' shift.
        sql = "SELECT CODINGRESO AS CODINGRESO FROM CAJAINGRESOS WHERE CODEMPRESA = " _
                & codEmpresa & " AND NUMCAJA = " & numcaja & " " _
                & " AND TIPOINGRESO = 1" _
                & " AND CODTURNO = " & codTurno

        da = New SqlClient.SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        ser.Cerrar(cnn)
        Return ds
    End Function

    '*****************************************///
    'DATASET LLENA GRILLA DE DESCRIPCIONES///
    '****************************************///
    Public Function DsRecorrerDescripcion(ByVal CodigoIngreso As Long, ByVal codEmpresa As Long) As DataSet
        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir
        da = New SqlClient.SqlDataAdapter
        sql = ""

        ' The inner joins drop any entry whose currency, concept or payment method has no matching
        ' row, so the data set can come back with no rows. Style 103 returns the date as
        ' dd/mm/yyyy text, and NULL amounts and rates come back as 0.
        sql = "SELECT I.CODMONEDA AS CODMONEDA, " & _
                      "RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
                      "RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
                      "I.CODTIPOEGRESO AS CODTIPOEGRESO, " & _
                      "RTRIM(TE.NUMTIPOEGRESO) AS NUMTIPOEGRESO, " & _
                      "RTRIM(TE.DESTIPOEGRESO) AS DESTIPOEGRESO, " & _
                      "ISNULL(I.COTIZACION1, 0) AS COTIZACION1, " & _
                      "ISNULL(I.COTIZACION2, 0) AS COTIZACION2, " & _
                      "ISNULL(I.IMPORTE, 0) AS IMPORTE, " & _
                      "CONVERT(VARCHAR(10), I.FECINGRESO, 103) AS FECINGRESO, " & _
                      "RTRIM(I.OBSERVACION) AS OBSERVACION, " & _
                      "F.CODFORCOBRO, " & _
                      "RTRIM(F.NUMFORCOBRO) AS NUMFORCOBRO, " & _
                      "RTRIM(DESFORCOBRO) AS DESFORCOBRO " & _
                      "FROM CAJAINGRESOS I " & _
                      "INNER JOIN MONEDA M ON I.CODMONEDA = M.CODMONEDA " & _
                      "INNER JOIN TIPOEGRESO TE ON I.CODTIPOEGRESO = TE.CODTIPOEGRESO " & _
                      "INNER JOIN TIPOFORMACOBRO F ON F.CODFORCOBRO = I.CODFORCOBRO " & _
                      "WHERE I.CODINGRESO = " & CodigoIngreso & " AND I.CODEMPRESA = " & codEmpresa & ""

        Try
            da = New SqlClient.SqlDataAdapter(sql, cnn)
            ds = New DataSet
            da.Fill(ds)
        Catch exc As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Returns one row per currency of the company, with the collection and sale factors from its
    ''' latest rate date. Several rates on that same date all appear.
    ''' </summary>
    Public Function RecorrerCotizacion(ByVal codigo_empresa As Integer) As SqlClient.SqlDataReader

        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        sql = ""
        sql = "SELECT RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
        "ISNULL(C.FACTORCOBRO, 0) AS FACTORCOBRO, " & _
        "ISNULL(C.FACTORVENTA, 0) AS FACTORVENTA, " & _
        "ISNULL(CONVERT(VARCHAR(10), C.FECHAMOVIMIENTO, 103), '') AS FECHA " & _
        "FROM MONEDA M, COTIZACION C " & _
        "WHERE(M.CODMONEDA = C.CODMONEDA) " & _
        "AND M.CODEMPRESA = " & codigo_empresa & _
        " AND C.FECHAMOVIMIENTO = (SELECT MAX(CO.FECHAMOVIMIENTO) FROM COTIZACION CO WHERE CO.CODMONEDA = M.CODMONEDA)"
        ' The reader needs the open connection, so nothing is closed here. The caller owns the
        ' reader, and closing it closes the connection. On error, the function returns Nothing.
        Try
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir()
            cmd.Connection = cnn
            cmd.CommandText = sql
            ' CloseConnection is what lets the caller's Close on the reader also release the
            ' connection opened above.
            Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
        Finally


        End Try

    End Function

    ''' <summary>
    ''' Returns the receipts linked to one income as a single string, for example "REC 10 - REC 11",
    ''' or an empty string when none are linked.
    ''' </summary>
    Public Function DsRecorrerRecibos(ByVal CodigoIngreso As Long) As String
        Dim dt As DataTable
        Dim vlnRecono As Integer
        dt = New DataTable("RECIBO")
        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir
        da = New SqlClient.SqlDataAdapter
        sql = ""

        ' DISTINCT keeps a receipt that covers several invoices from being listed more than once.
        sql = "SELECT DISTINCT RTRIM(TC.NUMTIPOCOMPRO) + ' ' + RTRIM(NUMCOMPROBANTE) AS RECIBO " & _
                    "FROM CAJAFACTURASCREDITO CFC " & _
                    "INNER JOIN COBRANZAS C " & _
                    "ON CFC.CODCOBRANZA = C.CODCOBRANZA AND CFC.MON_CODMONEDA = C.CODMONEDA " & _
                    "AND CFC.CODFORCOBRO = C.CODFORCOBRO " & _
                    "INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = C.CODCOMPROBANTE " & _
                    "WHERE CFC.CODINGRESO = " & CodigoIngreso & " "
        Try
            da = New SqlClient.SqlDataAdapter(sql, cnn)
            ds = New DataSet
            da.Fill(dt)
            ' The return value starts empty here, so if the error happens before this line the
            ' function returns Nothing.
            DsRecorrerRecibos = ""
            For vlnRecono = 0 To dt.Rows.Count - 1
                ' The separator is added only before the second and later entries, so the string
                ' never starts with " - ".
                If DsRecorrerRecibos <> "" Then DsRecorrerRecibos = DsRecorrerRecibos & " - "
                DsRecorrerRecibos = DsRecorrerRecibos & dt.Rows(vlnRecono)("RECIBO")
            Next
        Catch exc As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
End Class
