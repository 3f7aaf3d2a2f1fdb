' Records, changes and removes cash-register outflows in CAJAEGRESOS, and reads them back. Each
' write method opens a connection from ser.Abrir and starts a named transaction. It runs its
' statements through one SqlCommand and passes that command, with its connection and transaction,
' to auditoria.InsertarMovimiento before committing. On failure it rolls back, shows the message
' in a message box and returns False, and it closes the connection in every case. The read methods
' return DataSets, except RecorrerCotizacion, which returns a live reader.
Imports System.Data.sqlclient
Imports System.Globalization
Imports BD.ABD
Imports Funcion.Funcion
Imports SentAuditoria.Auditoria

Public Class Egresos

    Dim ser As New BD.ABD
    Dim sentfuncion As New Funcion.Funcion
    Dim auditoria As New SentAuditoria.Auditoria
    Dim sql As String
    Dim myTrans As SqlTransaction
    Dim cmd As SqlCommand
    Dim ds As DataSet
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    ''' <summary>
    ''' Every method shares this field and replaces it with a fresh connection from ser.Abrir. After
    ''' RecorrerCotizacion it still refers to the connection that the returned reader holds open.
    ''' </summary>
    Dim cnn As SqlConnection
    Dim strFecha As String

    Private formato As New CultureInfo("es-PY", True)
    Dim fecha As DateTime
    Dim b As DateTime

    ''' <summary>
    ''' Adds one outflow under a code computed inside the transaction. It links the outflow to the
    ''' cash opening for the same shift, register and date, then writes the audit entry. It returns
    ''' True only after Commit succeeds.
    ''' </summary>
    Public Function Insertar(ByVal codTipoEgreso As Long, ByVal numeroCuota As Integer, ByVal codCompra As Long, ByVal numCaja As Long, ByVal importe As String, _
                          ByVal codMoneda As Long, ByVal cotizacion1 As String, ByVal cotizacion2 As String, _
                          ByVal fechaMovimiento As String, ByVal observacion As String, ByVal codUsuario As Long, _
                          ByVal codEmpresa As Long, ByVal codForCobro As Long, ByVal codTurno As Long) As Boolean
        Dim comm As New SqlCommand
        cnn = New SqlConnection
        cnn = ser.Abrir
        Dim codEgreso As Long
        Dim CompraCosignada As String
        Dim NroCuota As String

        ' Zero means no purchase, so the text NULL goes into the SQL and the column stays empty.
        ' Any other value becomes its digits, so codCompra 57 puts 57 in the VALUES list.
        If codCompra = 0 Then
            CompraCosignada = "NULL"
        Else
            CompraCosignada = codCompra
        End If
        ' Same rule as the purchase code: a quota number of 0 is stored as NULL.
        If numeroCuota = 0 Then
            NroCuota = "NULL"
        Else
            NroCuota = numeroCuota
        End If
        ' BeginTransaction needs an already open connection, so this relies on ser.Abrir returning
        ' one open. Each Rollback passes the name given here, which rolls back the whole
        ' transaction.
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadUncommitted, "InsertarEgreso")
        comm.Connection = cnn
        comm.Transaction = myTrans
        Try
            ' CODEGRESO is chosen here, not by the database, and the same value goes into the audit
            ' record. It is read inside the transaction, with the table locked until it ends, so
            ' two users saving at the same time get different codes.
            comm.CommandText = "SELECT ISNULL(MAX(CODEGRESO), 0) + 1 FROM CAJAEGRESOS WITH (UPDLOCK, HOLDLOCK)"
            ' With 41 as the highest stored code, the new code is 42. An empty table gives
            ' ISNULL(NULL, 0) + 1 = 1.
            codEgreso = comm.ExecuteScalar()
            sql = ""
            ' Codes are written straight into the text, while amount, rates, date and remark go as
            ' string parameters for the server to convert. NUMAPERTURA comes from a subquery. If
            ' no opening matches, it is stored as NULL. If more than one matches, the statement
            ' fails and the insert rolls back.
            sql = "INSERT INTO CAJAEGRESOS(CODEGRESO, CODTIPOEGRESO, NUMEROCUOTA, CODCOMPRA, NUMCAJA, IMPORTE, " & _
                  "CODMONEDA, COTIZACION1, COTIZACION2, FECHAMOVIMIENTO, OBSERVACION, CODUSUARIO, CODEMPRESA, FECGRA, CODFORCOBRO, CODTURNO, NUMAPERTURA) " & _
                  "VALUES(" & codEgreso & ", " & codTipoEgreso & ", " & NroCuota & ", " & CompraCosignada & ", " & numCaja & ", @IMPORTE, " & _
                  codMoneda & ", @COTIZACION1, @COTIZACION2, @FECHAMOVIMIENTO, " & _
                  "@OBSERVACION, " & codUsuario & ", " & codEmpresa & ", GETDATE(), " & codForCobro & ", " & codTurno & ", " & _
                  "(SELECT NUMAPERTURA FROM CAJAAPERTURA WHERE CODTURNO = @CODTURNO AND NUMCAJA = @NUMCAJA AND FECAPERTURA = @FECHAMOVIMIENTO))"
            comm.CommandText = sql
            comm.Parameters.AddWithValue("@IMPORTE", importe)
            comm.Parameters.AddWithValue("@COTIZACION1", cotizacion1)
            comm.Parameters.AddWithValue("@COTIZACION2", cotizacion2)
            ' This parameter serves twice, as the stored movement date and as the FECAPERTURA the
            ' opening must equal to be found.
            comm.Parameters.AddWithValue("@FECHAMOVIMIENTO", fechaMovimiento)
            comm.Parameters.AddWithValue("@OBSERVACION", observacion)
            ' The register's opening of that shift and day, which CierreCaja closes by.
            comm.Parameters.AddWithValue("@CODTURNO", codTurno)
            comm.Parameters.AddWithValue("@NUMCAJA", numCaja)
            comm.ExecuteNonQuery()
            ' Leaves the command without this insert's parameters before it is handed to the audit
            ' call.
            comm.Parameters.Clear()
            ' Descripcion_Tabla turns the register, outflow type and currency codes into
            ' descriptions for this company. The flags here are 1, 0, 0; they are 0, 1, 0 in
            ' Modificar and 0, 0, 1 in Eliminar. An exception here also rolls back the insert,
            ' because Commit comes after.
            auditoria.InsertarMovimiento("Caja - Egreso", "CAJA Nro.: " & sentfuncion.Descripcion_Tabla("NUMEROCAJA", "CAJA", "NUMCAJA", numCaja, codEmpresa), "Concepto: " & sentfuncion.Descripcion_Tabla("DESTIPOEGRESO", "TIPOEGRESO", "CODTIPOEGRESO", codTipoEgreso, codEmpresa), codEgreso, sentfuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codMoneda, codEmpresa), cotizacion1, cotizacion2, fechaMovimiento, fechaMovimiento, observacion, importe, "", 1, 0, 0, codUsuario, codEmpresa, comm)
            myTrans.Commit()
            Insertar = True
        Catch ex As Exception
            ' If Rollback itself throws while the transaction still has a connection, the method
            ' returns False at once without the message box, and Finally still closes the
            ' connection. A transaction that has already ended has no connection, so that case
            ' falls through to the message.
            Try
                myTrans.Rollback("InsertarEgreso")
            Catch
                If myTrans.Connection IsNot Nothing Then
                    Insertar = False
                    Exit Function
                End If
            End Try
            MsgBox(ex.Message)
            Insertar = False
        Finally
            cnn.Close()
        End Try
    End Function
    'Hace el Traslado de Egresos
    Public Function Modificar(ByVal codEgreso As Long, ByVal codTipoEgreso As Long, ByVal numCaja As Long, ByVal importe As String, _
                          ByVal fechaMovimiento As String, ByVal observacion As String, ByVal codUsuario As Long, _
                          ByVal codEmpresa As Long, ByVal CodMoneda As Long, ByVal cotizacion1 As String, ByVal cotizacion2 As String, _
                          ByVal codForCobro As Long, ByVal codTurno As Long) As Boolean
        ' Rewrites one outflow, chosen by code and company, in the same transaction as its audit
        ' entry. Currency and both rates feed only the audit record. CODMONEDA, COTIZACION1,
        ' COTIZACION2, NUMAPERTURA and the purchase link keep their stored values.
        Dim comm As New SqlCommand
        cnn = New SqlConnection
        cnn = ser.Abrir
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadUncommitted, "ModificarEgreso")
        comm.Connection = cnn
        comm.Transaction = myTrans
        Try
            sql = ""
            ' The WHERE also filters on company, so a code from another company updates no row.
            ' The audit entry and True follow whether or not a row matched.
            sql = "UPDATE CAJAEGRESOS SET " & _
                  "CODTIPOEGRESO = " & codTipoEgreso & ", " & _
                  "NUMCAJA = " & numCaja & ", " & _
                  "IMPORTE = @IMPORTE, " & _
                  "FECHAMOVIMIENTO = @FECHAMOVIMIENTO, " & _
                  "OBSERVACION = @OBSERVACION, " & _
                  "CODUSUARIO = " & codUsuario & ", " & _
                  "FECGRA = GETDATE(), " & _
                  "CODFORCOBRO = " & codForCobro & ", " & _
                  "CODTURNO = " & codTurno & _
                  " WHERE " & _
                  "CODEGRESO = " & codEgreso & " " & "AND " & _
                  "CODEMPRESA = " & codEmpresa & ""
            comm.CommandText = sql
            comm.Parameters.AddWithValue("@IMPORTE", importe)
            comm.Parameters.AddWithValue("@FECHAMOVIMIENTO", fechaMovimiento)
            comm.Parameters.AddWithValue("@OBSERVACION", observacion)
            comm.ExecuteNonQuery()
            comm.Parameters.Clear()
            auditoria.InsertarMovimiento("Caja - Egreso", "CAJA Nro.: " & sentfuncion.Descripcion_Tabla("NUMEROCAJA", "CAJA", "NUMCAJA", numCaja, codEmpresa), "Concepto: " & sentfuncion.Descripcion_Tabla("DESTIPOEGRESO", "TIPOEGRESO", "CODTIPOEGRESO", codTipoEgreso, codEmpresa), codEgreso, sentfuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", CodMoneda, codEmpresa), cotizacion1, cotizacion2, fechaMovimiento, fechaMovimiento, observacion, importe, "", 0, 1, 0, codUsuario, codEmpresa, comm)
            myTrans.Commit()
            Modificar = True
        Catch ex As Exception
            Try
                myTrans.Rollback("ModificarEgreso")
            Catch
                If myTrans.Connection IsNot Nothing Then
                    Modificar = False
                    Exit Function
                End If
            End Try
            MsgBox(ex.Message)
            Modificar = False
        Finally
            cnn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one outflow after clearing the rows that refer to it, then writes the audit entry.
    ''' All three statements and the audit share one transaction, so a failure anywhere leaves the
    ''' references intact.
    ''' </summary>
    Public Function Eliminar(ByVal codEgreso As Long, ByVal numcaja As Long, ByVal codtipoegreso As Long, ByVal importe As String, _
                             ByVal codmoneda As Long, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal fechamovimiento As String, _
                             ByVal observacion As String, ByVal codusuario As Long, ByVal codempresa As Long) As Boolean
        Dim comm As New SqlCommand
        cnn = New SqlConnection
        cnn = ser.Abrir
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadUncommitted, "EliminarEgreso")
        comm.Connection = cnn
        comm.Transaction = myTrans
        Try
            sql = ""
            ' Payment rows in COMPRASFORMAPAGO and PAGANZAS keep existing, but they stop pointing
            ' at the code being deleted.
            sql = "UPDATE COMPRASFORMAPAGO SET CODEGRESO = NULL WHERE CODEGRESO = " & codEgreso & " "
            comm.CommandText = sql
            comm.ExecuteNonQuery()
            sql = ""
            sql = "UPDATE PAGANZAS SET CODEGRESO = NULL WHERE CODEGRESO = " & codEgreso & " "
            comm.CommandText = sql
            comm.ExecuteNonQuery()
            sql = ""
            ' Only the code is matched here, whereas Modificar also filters by company.
            sql = "DELETE FROM CAJAEGRESOS WHERE CODEGRESO = " & codEgreso & " "
            comm.CommandText = sql
            comm.ExecuteNonQuery()
            auditoria.InsertarMovimiento("Caja - Egreso", "CAJA Nro.: " & sentfuncion.Descripcion_Tabla("NUMEROCAJA", "CAJA", "NUMCAJA", numcaja, codempresa), "Concepto: " & sentfuncion.Descripcion_Tabla("DESTIPOEGRESO", "TIPOEGRESO", "CODTIPOEGRESO", codtipoegreso, codempresa), codEgreso, sentfuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codmoneda, codempresa), cotizacion1, cotizacion2, fechamovimiento, fechamovimiento, observacion, importe, "", 0, 0, 1, codusuario, codempresa, comm)
            myTrans.Commit()
            Eliminar = True
        Catch ex As Exception
            Try
                myTrans.Rollback("EliminarEgreso")
            Catch
                If myTrans.Connection IsNot Nothing Then
                    Eliminar = False
                    Exit Function
                End If
            End Try
            MsgBox(ex.Message)
            Eliminar = False
        Finally
            cnn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lists the outflow codes of one company, register and shift as a single-column table. With no
    ''' ORDER BY, row order is whatever the server returns. Without a Try, any error reaches the
    ''' caller.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal numcaja As Long, ByVal codEmpresa As Long, ByVal codTurno As Long) As DataSet
        cnn = New SqlConnection
        cnn = ser.Abrir
        da = New SqlDataAdapter
        sql = ""
        sql = "SELECT CODEGRESO AS CODEGRESO FROM CAJAEGRESOS WHERE CODEMPRESA = " & codEmpresa & "AND NUMCAJA = " & numcaja & " AND CODTURNO = " & codTurno

        ' Fill leaves an already open connection open, which is why it is closed right after.
        da = New SqlDataAdapter(sql, (cnn))
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        Return ds
    End Function

    ''' <summary>
    ''' Returns one table with the outflow's type, purchase, quota, amount, currency, rates, date,
    ''' remark and payment-form details for the given code and company.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal CodigoEgreso As Long, ByVal codEmpresa As Long) As DataSet
        cnn = New SqlConnection
        cnn = ser.Abrir
        da = New SqlDataAdapter
        sql = ""
        ' The inner joins drop the row if its type, currency or payment form has no match.
        ' Purchase fields come from correlated subqueries wrapped in ISNULL, so an outflow without
        ' CODCOMPRA shows 0 or an empty string. NUMEROCUOTA is cast to text so that a missing
        ' quota becomes ''. Style 103 formats the date as dd/mm/yyyy.
        sql = "SELECT E.CODTIPOEGRESO AS CODTIPOEGRESO, RTRIM(TE.NUMTIPOEGRESO) AS NUMTIPOEGRESO, " & _
              "RTRIM(TE.DESTIPOEGRESO) AS DESTIPOEGRESO, ISNULL(E.CODCOMPRA, 0) AS CODCOMPRA, " & _
              "ISNULL(CAST(E.NUMEROCUOTA AS VARCHAR(5)), '')AS NUMEROCUOTA, " & _
              "ISNULL ((SELECT RTRIM(C.NUMCOMPRA) AS NUMCOMPRA FROM COMPRAS C WHERE C.CODCOMPRA = E.CODCOMPRA), '') AS NUMCOMPRA, " & _
              "ISNULL ((SELECT TC.CODCOMPROBANTE FROM TIPOCOMPROBANTE TC INNER JOIN COMPRAS COM ON COM.CODCOMPROBANTE = TC.CODCOMPROBANTE WHERE COM.CODCOMPRA = E.CODCOMPRA), 0) AS CODCOMPROBANTE, " & _
              "ISNULL ((SELECT RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO FROM TIPOCOMPROBANTE TC INNER JOIN COMPRAS COM ON COM.CODCOMPROBANTE = TC.CODCOMPROBANTE WHERE COM.CODCOMPRA = E.CODCOMPRA), '') AS NUMTIPOCOMPRO, " & _
              "ISNULL ((SELECT RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE TC INNER JOIN COMPRAS COM ON COM.CODCOMPROBANTE = TC.CODCOMPROBANTE WHERE COM.CODCOMPRA = E.CODCOMPRA), '') AS DESCOMPROBANTE, " & _
              "E.IMPORTE AS IMPORTE, E.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
              "E.COTIZACION1 AS COTIZACION1, E.COTIZACION2 AS COTIZACION2, CONVERT(VARCHAR(10), E.FECHAMOVIMIENTO, 103) AS FECHAMOVIMIENTO, " & _
              "RTRIM(E.OBSERVACION)AS OBSERVACION, F.CODFORCOBRO, RTRIM(F.NUMFORCOBRO) AS NUMFORCOBRO, " & _
              "RTRIM(DESFORCOBRO) AS DESFORCOBRO FROM CAJAEGRESOS E " & _
              "INNER JOIN TIPOEGRESO TE ON E.CODTIPOEGRESO = TE.CODTIPOEGRESO " & _
              "INNER JOIN MONEDA M ON E.CODMONEDA = M.CODMONEDA " & _
              "INNER JOIN TIPOFORMACOBRO F ON F.CODFORCOBRO = E.CODFORCOBRO " & _
              "WHERE E.CODEGRESO = " & CodigoEgreso & " " & _
              "AND E.CODEMPRESA = " & codEmpresa & " "
        Try
            da = New SqlDataAdapter(sql, (cnn))
            ' ds is assigned before Fill, so a failed Fill returns this empty DataSet, not an
            ' earlier result.
            ds = New DataSet
            da.Fill(ds)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            cnn.Close()
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Returns an open reader. The connection stays open because the reader needs it; closing the
    ''' reader closes the connection.
    ''' </summary>
    Public Function RecorrerCotizacion(ByVal codigo_empresa As Integer) As SqlDataReader
        Dim comando As New SqlCommand
        sql = ""
        Dim ua As String
        ' For each currency of the company, this picks the COTIZACION row dated on that currency's
        ' latest date. A currency quoted on three days yields only the last day's row, and two
        ' rows on that same date both appear. Currencies with no quotation are left out, and
        ' missing factors read as 0.
        sql = "SELECT " & _
              "RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
              "ISNULL(C.FACTORCOBRO, 0) AS FACTORCOBRO, " & _
              "ISNULL(C.FACTORVENTA, 0) AS FACTORVENTA, " & _
              "ISNULL(CONVERT(VARCHAR(10), C.FECHAMOVIMIENTO, 103), '') AS FECHA " & _
              "FROM MONEDA M, COTIZACION C " & _
              "WHERE(M.CODMONEDA = C.CODMONEDA) " & _
              "AND M.CODEMPRESA = " & codigo_empresa & " " & _
              "AND C.FECHAMOVIMIENTO = (SELECT MAX(CO.FECHAMOVIMIENTO) FROM COTIZACION CO WHERE CO.CODMONEDA = M.CODMONEDA)"
        Try
            cnn = New SqlConnection
            cnn = ser.Abrir
            comando.Connection = cnn
            comando.CommandText = sql
            ' CloseConnection ties the connection's lifetime to the reader. If opening or
            ' executing fails, the message is shown and the function returns Nothing, so callers
            ' must check the result before reading.
            RecorrerCotizacion = comando.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            MsgBox(ex.ToString)
            Exit Function
        Finally

        End Try

    End Function

End Class
