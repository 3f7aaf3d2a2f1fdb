''' <summary>
''' Keeps the CAJA table of cash registers and records a voided voucher. Insertar, Modificar,
''' Eliminar and AnularComprobante share one pattern: take a connection from ser, begin a named
''' transaction, run the statement, write an audit row through auditoria on the same command so it
''' joins that transaction, then commit or roll back, and always hand the connection to ser.Cerrar.
''' The read methods open a connection, fill or read, and close it. The connection, SQL text,
''' adapter, dataset and shared command are fields, so each call replaces what the previous call
''' left in them.
''' </summary>
Public Class Caja
    Private sql As String
    Private ser As New BD.ABD
    Private sentFuncion As New Funcion.Funcion
    Private auditoria As New SentAuditoria.Auditoria
    ''' <summary>
    ''' Shared command used by ExisteCierre and AnularComprobante. Eliminar and Modificar declare
    ''' their own local cmd, which hides this field.
    ''' </summary>
    Private cmd As New SqlClient.SqlCommand
    Private ds As DataSet
    Private dr As SqlClient.SqlDataReader
    Private da As SqlClient.SqlDataAdapter
    Private cnn As SqlClient.SqlConnection
    ''' <summary>
    ''' Transaction used by Insertar, Eliminar and Modificar. AnularComprobante hides it with a
    ''' local of the same name.
    ''' </summary>
    Private myTrans As SqlClient.SqlTransaction 'Trans.
    ''' <summary>
    ''' Only Insertar writes this field. In Eliminar and Modificar, the parameter named NumCaja
    ''' hides it.
    ''' </summary>
    Private NumCaja As Long
    ''' <summary>
    ''' Returns True only once the CAJA row and its audit row have both been committed. Every
    ''' exception ends in False.
    ''' </summary>
    Public Function Insertar(ByVal numeroCaja As String, ByVal codSucursal As Long, ByVal codPlanCuenta As String, _
            ByVal codCobrador As Long, ByVal codUsuario As Long, ByVal CodEmpresa As Long) As Boolean
        Dim guardar As New SqlClient.SqlCommand
        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir
        ' The name given here is the one Rollback uses below. Both must match for the rollback to
        ' target this transaction.
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadUncommitted, "InsertarCaja")
        guardar.Connection = cnn
        guardar.Transaction = myTrans
        ' The next internal number is the current maximum plus one, so with a highest NUMCAJA of 7
        ' the new row gets 8. Maximo is given neither this connection nor the transaction.
        NumCaja = sentFuncion.Maximo("NUMCAJA", "CAJA") + 1
        ' NumCaja is 0 here only when Maximo returned -1; it is then raised to 1 so the first
        ' register never gets number 0.
        If NumCaja = 0 Then
            NumCaja = NumCaja + 1
        End If
        ' Val reads only a leading number, so "", "0" and text such as "abc" all count as no
        ' account, while "12abc" is kept as typed. The "NULL" text is only a marker that is turned
        ' into DBNull further down.
        If Val(codPlanCuenta) = 0 Then
            codPlanCuenta = "NULL"
        End If
        Try
            sql = ""
            ' The numeric codes are Long and are concatenated into the text as digits. The two
            ' string values go through parameters instead.
            sql = "INSERT INTO CAJA (" & _
                        "NUMCAJA, " & _
                        "NUMEROCAJA, " & _
                        "CODSUCURSAL, " & _
                        "CODPLANCUENTA, " & _
                        "CODCOBRADOR, " & _
                        "CODEMPRESA, " & _
                        "CODUSUARIO, " & _
                        "FECGRA" & _
                    ") VALUES( " & _
                        "" & NumCaja & ", " & _
                        "@NUMEROCAJA, " & _
                        "" & codSucursal & ", " & _
                        "@CODPLANCUENTA, " & _
                        "" & codCobrador & ", " & _
                        "" & CodEmpresa & ", " & _
                        "" & codUsuario & ", " & _
                        "GETDATE())"
            guardar.CommandText = sql
            ' A Nothing register number is sent as an empty string, not as a missing parameter.
            guardar.Parameters.AddWithValue("@NUMEROCAJA", If(numeroCaja, ""))
            ' The "NULL" marker set above becomes DBNull. Any other text is sent unchanged as a
            ' string parameter.
            guardar.Parameters.AddWithValue("@CODPLANCUENTA", If(codPlanCuenta = "NULL", CObj(DBNull.Value), CObj(codPlanCuenta)))
            guardar.ExecuteNonQuery()
            ' The same command is passed to the audit call, so its parameters are cleared first;
            ' otherwise they would be sent along with the audit statement.
            guardar.Parameters.Clear()
            '-------------Control de Auditoria----------
            auditoria.InsertarTabla("Caja", numeroCaja, "Sucursal : " & sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSucursal, CodEmpresa) & " Cobrador: " & sentFuncion.Descripcion_Tabla("DESCOBRADOR", "COBRADOR", "CODCOBRADOR", codCobrador, CodEmpresa), 1, 0, 0, codUsuario, CodEmpresa, guardar)
            ' The commit comes after the audit call, so the CAJA row and its audit row are saved
            ' together or not at all.
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                ' Only a SqlException from the rollback is caught here. Any path through this
                ' handler reports False.
                myTrans.Rollback("InsertarCaja")
            Catch ex3 As SqlClient.SqlException
                Return False
            End Try
            Return False
        Finally
            ' This runs on every path, including after Return True, so the connection is always
            ' handed back to Cerrar.
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Deletes by NUMCAJA alone. The branch, collector and company codes are used only to build the
    ''' audit text.
    ''' </summary>
    Public Function Eliminar(ByVal NumCaja As Long, ByVal codsucursal As Long, _
    ByVal codempresa As Long, ByVal codcobrador As Long, ByVal codusuario As Long) As Boolean
        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir
        Dim cmd As SqlClient.SqlCommand = cnn.CreateCommand
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadUncommitted, "EliminarCaja")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Try
            sql = ""
            sql = "DELETE FROM CAJA WHERE NUMCAJA = " & NumCaja & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            '-------------Control de Auditoria----------
            auditoria.InsertarTabla("Caja", NumCaja, "Sucursal : " & sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codsucursal, codempresa) & " Cobrador: " & sentFuncion.Descripcion_Tabla("DESCOBRADOR", "COBRADOR", "CODCOBRADOR", codcobrador, codempresa), 0, 0, 1, codusuario, codempresa, cmd)
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("EliminarCaja")
            Catch ex3 As SqlClient.SqlException
                Return False
            End Try
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Updates the row matched by NUMCAJA and CODEMPRESA. If no row matches, the UPDATE changes
    ''' nothing, yet the audit row is still written and the method returns True.
    ''' </summary>
    Public Function Modificar(ByVal NumCaja As Long, ByVal CodSucursal As Long, ByVal CodPlanCuenta As String, ByVal CodCobrador As Long, ByVal CodUSU As Long, ByVal CodEmpresa As Long) As Boolean
        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir
        Dim cmd As SqlClient.SqlCommand = cnn.CreateCommand
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadUncommitted, "ModificarCaja")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        ' Same rule as in Insertar: a value that Val reads as 0 is stored as NULL.
        If Val(CodPlanCuenta) = 0 Then
            CodPlanCuenta = "NULL"
        End If
        Try
            sql = ""
            sql = "UPDATE CAJA SET " & _
            "CODSUCURSAL = " & CodSucursal & ", " & _
            "CODPLANCUENTA = @CODPLANCUENTA," & _
            "CODCOBRADOR = " & CodCobrador & ", " & _
            " CODUSUARIO = " & CodUSU & _
            ", FECGRA = GETDATE () " & _
            "WHERE NUMCAJA = " & NumCaja & " AND CODEMPRESA = " & CodEmpresa & ""
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@CODPLANCUENTA", If(CodPlanCuenta = "NULL", CObj(DBNull.Value), CObj(CodPlanCuenta)))
            cmd.ExecuteNonQuery()
            ' Cleared before the same command is passed to the audit call, as in Insertar.
            cmd.Parameters.Clear()
            '-------------Control de Auditoria----------
            auditoria.InsertarTabla("Caja", NumCaja, "Sucursal : " & sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", CodSucursal, CodEmpresa) & " Cobrador: " & sentFuncion.Descripcion_Tabla("DESCOBRADOR", "COBRADOR", "CODCOBRADOR", CodCobrador, CodEmpresa), 0, 1, 0, CodUSU, CodEmpresa, cmd)
            myTrans.Commit()
            Return True
        Catch ex As Exception
            ' Debug.Print writes only when the build defines DEBUG, so nothing is shown to the
            ' user here.
            Debug.Print(ex.Message)
            Try
                myTrans.Rollback("ModificarCaja")
            Catch ex2 As SqlClient.SqlException
                ' Both outcomes of this check lead to False, since the line after the inner Try
                ' returns False as well.
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Returns a DataSet with one table listing the company's register numbers in ascending NUMCAJA
    ''' order. The adapter and dataset are kept in the class fields.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal CodEmpresa As Long) As DataSet
        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir
        da = New SqlClient.SqlDataAdapter
        sql = ""
        sql = "SELECT NUMCAJA FROM CAJA WHERE CODEMPRESA = " & CodEmpresa & " ORDER BY NUMCAJA"
        da = New SqlClient.SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        ser.Cerrar(cnn)
        Return (ds)
    End Function
    ''' <summary>
    ''' Returns the detail of one register with its branch, collector and plan account. Because
    ''' COBRADOR and SUCURSAL are inner joins, a register whose collector or branch row is missing
    ''' yields an empty table.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codCaja As Long, ByVal codEmpresa As Long) As DataSet
        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir
        da = New SqlClient.SqlDataAdapter
        sql = ""
        ' A NULL plan account comes back as CODPLANCUENTA 0 with empty NUMPLANCUENTA and
        ' DESPLANCUENTA. Passing that 0 back to Modificar stores NULL again through its Val rule,
        ' so a register with no account round-trips unchanged.
        sql = "SELECT RTRIM(C.NUMEROCAJA) AS NUMEROCAJA, " & _
                "C.CODSUCURSAL AS CODSUCURSAL, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
                "ISNULL(C.CODPLANCUENTA, 0) AS CODPLANCUENTA, " & _
                "ISNULL(RTRIM(CAST((SELECT PLA.NUMPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODEMPRESA = " & codEmpresa & " AND C.CODPLANCUENTA = PLA.CODPLANCUENTA) AS VARCHAR(40))),'')  AS NUMPLANCUENTA, " & _
                "ISNULL(RTRIM(CAST((SELECT PLA.DESPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODEMPRESA = " & codEmpresa & " AND C.CODPLANCUENTA = PLA.CODPLANCUENTA) AS VARCHAR(40))),'')  AS DESPLANCUENTA, " & _
                "C.CODCOBRADOR AS CODCOBRADOR, RTRIM(CO.NUMCOBRADOR) AS NUMCOBRADOR, RTRIM(CO.DESCOBRADOR) AS DESCOBRADOR " & _
            "FROM CAJA C " & _
                "INNER JOIN COBRADOR CO ON C.CODCOBRADOR = CO.CODCOBRADOR " & _
                "INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & _
            "WHERE C.NUMCAJA = " & codCaja & " And C.CODEMPRESA = " & codEmpresa & ""
        da = New SqlClient.SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        ser.Cerrar(cnn)
        Return (ds)
    End Function
    ''' <summary>
    ''' Returns True when CAJACIERRE has a closing row for this register, date, shift and company.
    ''' </summary>
    Public Function ExisteCierre(ByVal numCaja As Long, ByVal codEmpresa As Long, ByVal fechaMovimiento As String, ByVal nivel As Integer, ByVal Codturno As Long) As Boolean
        ' At level 1 the lookup is skipped and the method always reports that no closing exists.
        If nivel = 1 Then
            Return False
        End If
        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' The date arrives as a string and SQL Server converts it with CAST. Its format must be
        ' one the server accepts under the session's date settings.
        sql = "SELECT CC.NUMCIERRE " & _
                "FROM CAJACIERRE CC " & _
                "WHERE CC.FECCIERRE = CAST(@FECHAMOVIMIENTO AS DATETIME) AND CC.NUMCAJA = " & numCaja & " AND CC.CODTURNO = " & Codturno & " AND CC.CODEMPRESA = " & codEmpresa & " "
        cmd.Connection = cnn
        cmd.CommandText = sql
        ' The shared command may still carry parameters from an earlier call, so they are cleared
        ' before the date is added.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@FECHAMOVIMIENTO", If(fechaMovimiento, ""))
        Try
            dr = cmd.ExecuteReader
            If dr.HasRows = True Then
                Return True
            End If
            Return False
        Catch ex As Exception
            ' After the message the method has no Return, so it falls through to the Boolean
            ' default, False.
            MsgBox(ex.ToString)
        Finally
            ' The reader is closed before the connection is released, so Cerrar does not receive a
            ' connection with an open reader.
            If dr IsNot Nothing Then
                dr.Close()
            End If
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Records a voucher as voided by inserting a COMPROBANTEANULADO row with IMPORTE 0, then
    ''' writes a movement audit row. Returns True only when both are committed.
    ''' </summary>
    Public Function AnularComprobante(ByVal codigo_sucursal As Long, ByVal codcomprobante As Long, ByVal numero As String, ByVal fecha As String, ByVal codCliente As Long, ByVal codCobrador As Long, ByVal tipo As Integer, ByVal codmoneda As Long, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal codusuario As Long, ByVal codEmpresa As Long) As Boolean
        cnn = New SqlClient.SqlConnection ' Abrir conexion.-
        ' Uses the overload of Abrir that takes the connection as an argument. The other methods
        ' instead take the connection Abrir returns.
        ser.Abrir(cnn)
        ' This local variable hides the field of the same name, so the other methods' transactions
        ' are not touched.
        Dim myTrans As SqlClient.SqlTransaction 'Trans.
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadUncommitted, "AnularComprobante")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Try
            sql = ""
            ' The new CODANULADO is computed inside the same batch as the insert: the maximum plus
            ' one, or 1 on an empty table. For example, a highest value of 41 gives 42, read on
            ' this connection and transaction.
            sql = " DECLARE @CODANULADO AS NUMERIC(18) " & vbCrLf & _
                  "       SET     @CODANULADO = (SELECT ISNULL(MAX(CODANULADO), 0) FROM COMPROBANTEANULADO) + 1 " & vbCrLf & _
                  "       INSERT INTO COMPROBANTEANULADO " & vbCrLf & _
                  "       (CODANULADO, CODCOMPROBANTE, CODCLIENTE, CODCOBRADOR, " & vbCrLf & _
                  "       CODMONEDA, CODUSUARIO, CODEMPRESA, NUMCOMPROBANTE, " & vbCrLf & _
                  "       IMPORTE, COTIZACION1, COTIZACION2, FECHACOMPROBANTE, " & vbCrLf & _
                  "       FECHAANULADO, FECGRA, TIPO) " & vbCrLf & _
                  "       VALUES " & vbCrLf & _
                  "       (@CODANULADO, " & codcomprobante & ", " & codCliente & ", " & codCobrador & ", " & vbCrLf & _
                  "       " & codmoneda & ", " & codusuario & ", " & codEmpresa & ", @NUMCOMPROBANTE, " & vbCrLf & _
                  "       0, @COTIZACION1, @COTIZACION2, @FECHACOMPROBANTE, " & vbCrLf & _
                  "       GETDATE(), GETDATE(), " & tipo & ") "
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@NUMCOMPROBANTE", If(numero, ""))
            ' The voucher date is sent as text, and the server converts it to the FECHACOMPROBANTE
            ' column type.
            cmd.Parameters.AddWithValue("@FECHACOMPROBANTE", If(fecha, ""))
            cmd.Parameters.AddWithValue("@COTIZACION1", If(cotizacion1, ""))
            cmd.Parameters.AddWithValue("@COTIZACION2", If(cotizacion2, ""))
            cmd.ExecuteNonQuery()
            ' Cleared so that the movement audit receives the command without the four parameters
            ' of the insert.
            cmd.Parameters.Clear()
            '--------------Para actualizar los movimientos----------------
            auditoria.InsertarMovimiento("Ventas", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codEmpresa), _
                                         sentFuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codcomprobante, codEmpresa) & " ANULACIÓN DE FACTURAS. ", _
                                         numero, sentFuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codmoneda, codEmpresa), _
                                         cotizacion1, cotizacion2, fecha, _
                                         Now.ToShortDateString, "ANULACIÓN DE COMPROBANTE DEL CLIENTE", 0, 0, 0, 0, 1, codusuario, codEmpresa, cmd)
            myTrans.Commit()
            Return True
        Catch ex As Exception
            ' The message box is modal and appears before the rollback. The transaction stays open
            ' until the user closes it.
            MsgBox(ex.ToString)
            Try
                myTrans.Rollback("AnularComprobante")
            Catch ex2 As SqlClient.SqlException
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
End Class
