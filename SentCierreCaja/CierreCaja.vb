Imports SentAuditoria
''' <summary>
''' Data access for closing a cash register ("cierre de caja") on SQL Server. RealizarCierre writes
''' a closing, its per-payment-method balances and an audit entry in one transaction. EliminarCierre
''' undoes a closing in the same way. The Verificar methods test whether a closing exists for a
''' date. RecorrerCotizacion and DsRecorrerFormasCobroCierre return open readers for the caller to
''' consume. VerificacionPrevia works out, from meter closings and sales, which products still have
''' quantity left to invoice.
''' </summary>
Public Class CierreCaja


    ''' <summary>
    ''' Every method gets its connection from ser.Abrir and hands it back to ser.Cerrar.
    ''' BeginTransaction is called right after Abrir, so Abrir has to return a connection that is
    ''' already open.
    ''' </summary>
    Dim ser As New BD.ABD
    Dim sentFuncion As New Funcion.Funcion
    ''' <summary>
    ''' InsertarMovimiento is given the command that carries the open transaction. The audit row is
    ''' therefore committed or rolled back together with the closing data it describes.
    ''' </summary>
    Dim auditoria As New Auditoria
    ''' <summary>
    ''' Every method clears this field and rebuilds it before use, so it only holds the text of the
    ''' call in progress.
    ''' </summary>
    Dim sql As String
    ''' <summary>
    ''' This field is shared by RealizarCierre and EliminarCierre, and each of them assigns a new
    ''' transaction to it. Its value only belongs to the call that is currently running.
    ''' </summary>
    Dim myTrans As SqlClient.SqlTransaction
    Dim cmd As SqlClient.SqlCommand
    Dim ds As DataSet
    Dim dr As SqlClient.SqlDataReader
    Dim da As SqlClient.SqlDataAdapter
    ''' <summary>
    ''' Each public method reassigns this connection field. Closing it in one method's Finally acts
    ''' on whatever connection the most recent call opened.
    ''' </summary>
    Dim cnn As SqlClient.SqlConnection
    Dim strFecha As String
    Dim formato As New System.Globalization.CultureInfo("es-PY", True)
    Dim fecha, b As Date
    ''' <summary>
    ''' After the loop in RealizarCierre, these four fields still hold the last row of dtSaldo,
    ''' already converted to dot-decimal text. The audit call reads them at that point.
    ''' EliminarCierre also passes importe to its audit call.
    ''' </summary>
    Dim cotizacion1 As String
    Dim cotizacion2 As String
    Dim importe As String
    Dim moneda As String
    ''' <summary>
    ''' VerificacionPrevia uses this field for two readers in turn on one connection. The first
    ''' reader has to be closed before the second ExecuteReader, because SqlClient allows one open
    ''' reader per connection unless multiple active result sets are enabled.
    ''' </summary>
    Dim dr1 As SqlClient.SqlDataReader
    ''' <summary>
    ''' Creates closing number maximo for one register, turn and opening, and returns True after
    ''' commit. In the same transaction it stamps the open income and expense rows with that number,
    ''' writes one CAJASALDO row per row of dtSaldo, and logs the action. dtSaldo needs the columns
    ''' Cotizacion1, Cotizacion2, CodMoneda, Importe and CodForCobro. The numeric columns are
    ''' expected as text in "1.234,50" form. On any failure the transaction is rolled back, the
    ''' message is shown and False is returned.
    ''' </summary>
    Public Function RealizarCierre(ByVal numCaja As Long, ByVal codCobrador As Long, ByVal codUsuario As Long, _
    ByVal codEmpresa As Long, ByVal fechaCierre As String, ByVal dtSaldo As DataTable, ByVal codsucursal As Long, ByVal codTurno As Long, ByVal NumAPERTURA As Long) As Boolean
        Dim cmd As New SqlClient.SqlCommand
        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir
        Dim maximo As Long
        ' The transaction is given a name so that the Rollback in the Catch block can refer to it
        ' by the same name.
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "CierreCaja")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Try
            ' Read inside the transaction, with the table locked until it ends, so two registers
            ' closing at the same time get different numbers.
            cmd.CommandText = "SELECT ISNULL(MAX(NUMCIERRE), 0) + 1 FROM CAJACIERRE WITH (UPDLOCK, HOLDLOCK)"
            ' ExecuteScalar returns an Object, which is converted to Long here. On an empty
            ' CAJACIERRE table the query yields 1, so the first closing is number 1.
            maximo = cmd.ExecuteScalar()
            If maximo = 0 Then
                maximo = 1
            End If
            sql = ""
            ' The batch starts by setting @ULTIMAFECHA to NULL, so its IF branch always runs. The
            ' opening date becomes the earliest FECINGRESO among this register and turn's income
            ' rows that have no closing yet. If there are none, the closing date itself is used.
            ' The header is inserted first, and then the unclosed income and expense rows of this
            ' opening are stamped with maximo. The per-row saldo statements appended in the loop
            ' below depend on that stamping.
            sql = " DECLARE @ULTIMAFECHA AS DATETIME " & vbCrLf & _
                  "       DECLARE @SALDOINICIAL NUMERIC(18,5) " & vbCrLf & _
                  vbCrLf & _
                  "       SET     @ULTIMAFECHA = NULL " & vbCrLf & _
                  vbCrLf & _
                  "       IF @ULTIMAFECHA IS NULL " & vbCrLf & _
                  "       BEGIN " & vbCrLf & _
                  "           DECLARE @MINIMAFECHAINGRESO AS DATETIME " & vbCrLf & _
                  vbCrLf & _
                  "           SET     @MINIMAFECHAINGRESO = " & vbCrLf & _
                  "                                       (SELECT MIN(FECINGRESO) FECHA " & vbCrLf & _
                  "                                       FROM CAJAINGRESOS " & vbCrLf & _
                  "                                       WHERE NUMCAJA = " & numCaja & vbCrLf & _
                  "                                       AND CODTURNO = " & codTurno & vbCrLf & _
                  "                                       AND NUMCIERRE IS NULL)" & vbCrLf & _
                  vbCrLf & _
                  "           SET     @ULTIMAFECHA =      (CASE " & vbCrLf & _
                  "                                       WHEN @MINIMAFECHAINGRESO IS NOT NULL THEN @MINIMAFECHAINGRESO " & vbCrLf & _
                  "                                       ELSE @FECHACIERRE" & vbCrLf & _
                  "                                       END) " & vbCrLf & _
                  "       END " & vbCrLf & _
                  vbCrLf & _
                  "       INSERT INTO CAJACIERRE " & vbCrLf & _
                  "       (NUMCIERRE, NUMCAJA, CODUSUARIO, CODEMPRESA, CODCOBRADOR, " & vbCrLf & _
                  "       FECAPERTURA, FECCIERRE, FECGRA,CODTURNO,NUMAPERTURA) " & vbCrLf & _
                  "       VALUES " & vbCrLf & _
                  "       (" & maximo & ", " & numCaja & ", " & codUsuario & ", " & codEmpresa & ", " & codCobrador & ", " & vbCrLf & _
                  "       @ULTIMAFECHA, @FECHACIERRE, GETDATE(), " & codTurno & "," & NumAPERTURA & ") " & vbCrLf & _
                  "       " & vbCrLf & _
                  "       UPDATE CAJAINGRESOS " & vbCrLf & _
                  "       SET NUMCIERRE = " & maximo & vbCrLf & _
                  "       WHERE NUMCAJA = " & numCaja & vbCrLf & _
                  "       AND CODTURNO = " & codTurno & vbCrLf & _
                  "       AND NUMCIERRE IS NULL " & vbCrLf & _
                  "       AND NUMAPERTURA =  " & NumAPERTURA & vbCrLf & _
                  vbCrLf & _
                  "       UPDATE CAJAEGRESOS " & vbCrLf & _
                  "       SET NUMCIERRE = " & maximo & vbCrLf & _
                  "       WHERE NUMCAJA = " & numCaja & vbCrLf & _
                  "       AND CODTURNO = " & codTurno & vbCrLf & _
                  "       AND NUMCIERRE IS NULL " & vbCrLf & _
                  "       AND NUMAPERTURA =  " & NumAPERTURA & vbCrLf & _
                  vbCrLf
            ' One parameter feeds both the fallback opening date and FECCIERRE, and the server
            ' converts the text to datetime. A Nothing date is sent as an empty string rather than
            ' NULL.
            cmd.Parameters.AddWithValue("@FECHACIERRE", If(fechaCierre, ""))
            ' The loop variable i is the class field declared further down, not a local. Each row
            ' adds both SQL text and parameters whose names carry the row index.
            For i = 0 To dtSaldo.Rows.Count - 1
                cotizacion1 = dtSaldo.Rows(i).Item("Cotizacion1")
                ' The string is converted from "1.234,50" style to "1234.50": first every
                ' thousands dot is removed, then the decimal comma becomes a dot. Text that
                ' already uses a dot as its decimal mark would lose it here. For example, "7.5"
                ' becomes "75".
                cotizacion1 = cotizacion1.Replace(".", "")
                cotizacion1 = cotizacion1.Replace(",", ".")
                cotizacion2 = dtSaldo.Rows(i).Item("Cotizacion2")
                cotizacion2 = cotizacion2.Replace(".", "")
                cotizacion2 = cotizacion2.Replace(",", ".")
                ' Only the last row's currency code survives the loop. The audit call uses it to
                ' look up a currency description.
                moneda = dtSaldo.Rows(i).Item("CodMoneda")
                importe = dtSaldo.Rows(i).Item("Importe")
                importe = importe.Replace(".", "")
                importe = importe.Replace(",", ".")
                ' The opening balance sums only the income rows already stamped with maximo by the
                ' UPDATE earlier in the same batch, filtered by this row's payment method and
                ' currency and by TIPOEGRESO.PRIORIDAD = 1. If this text ran before that UPDATE,
                ' the sum would be 0. With no matches ISNULL also yields 0. The value passed as
                ' Importe becomes SALDOCIERRE.
                sql = sql & "   SET     @SALDOINICIAL = " & vbCrLf & _
                      "                           (SELECT ISNULL(SUM(CI.IMPORTE), 0) AS SALDOINICIAL " & vbCrLf & _
                      "                           FROM CAJAINGRESOS CI INNER JOIN TIPOEGRESO TE ON TE.CODTIPOEGRESO = CI.CODTIPOEGRESO " & vbCrLf & _
                      "                           WHERE CI.CODFORCOBRO = @CODFORCOBRO" & i & " " & vbCrLf & _
                      "                           AND CI.CODMONEDA = @CODMONEDA" & i & " " & vbCrLf & _
                      "                           AND CI.NUMCAJA = " & numCaja & " " & vbCrLf & _
                      "                           AND CI.CODTURNO = " & codTurno & " " & vbCrLf & _
                      "                           AND CI.NUMCIERRE = " & maximo & vbCrLf & _
                      "                           AND TE.PRIORIDAD = 1) " & vbCrLf & _
                      "   INSERT INTO CAJASALDO " & vbCrLf & _
                      "   (NUMCIERRE, CODFORCOBRO, CODMONEDA, COTIZACION1, COTIZACION2, " & vbCrLf & _
                      "   SALDOINICIAL, SALDOCIERRE) " & vbCrLf & _
                      "   VALUES " & vbCrLf & _
                      "   (" & maximo & ", @CODFORCOBRO" & i & ", @CODMONEDA" & i & ", @COTIZACION1_" & i & ", @COTIZACION2_" & i & ", " & vbCrLf & _
                      "   @SALDOINICIAL, @IMPORTE" & i & ") " & vbCrLf & vbCrLf
                ' The suffix keeps the names unique across rows. Row 0 uses @CODFORCOBRO0 and
                ' @COTIZACION1_0, row 1 uses @CODFORCOBRO1, and so on. The COTIZACION names have
                ' an underscore between the name and the index.
                cmd.Parameters.AddWithValue("@CODFORCOBRO" & i, dtSaldo.Rows(i).Item("CodForCobro"))
                cmd.Parameters.AddWithValue("@CODMONEDA" & i, dtSaldo.Rows(i).Item("CodMoneda"))
                cmd.Parameters.AddWithValue("@COTIZACION1_" & i, cotizacion1)
                cmd.Parameters.AddWithValue("@COTIZACION2_" & i, cotizacion2)
                cmd.Parameters.AddWithValue("@IMPORTE" & i, importe)
            Next
            ' The header, the stamping and every saldo row go to the server as a single batch. A
            ' failure in any statement raises here, and the Catch then rolls everything back.
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            ' The parameters are cleared so the audit call gets the command without the
            ' @FECHACIERRE and per-row parameters added for the batch.
            cmd.Parameters.Clear()
            ' The audit entry is written through the same command, inside the open transaction. It
            ' records the branch and currency descriptions, the closing number, the last row's
            ' rates and amount, and the number of saldo rows.
            auditoria.InsertarMovimiento("Cierre de Caja", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codsucursal, codEmpresa), "", " Cierre Nro.: " & maximo, sentFuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", moneda, codEmpresa), cotizacion1, cotizacion2, fechaCierre, "", "", importe, dtSaldo.Rows.Count, 1, 0, 0, codUsuario, codEmpresa, cmd)

            ' The commit happens only after the audit row has been written. A failure while
            ' logging therefore also discards the closing.
            myTrans.Commit()
            Return True
        Catch exc As Exception
            ' If Rollback itself throws and the transaction still reports a connection, the method
            ' returns False without showing the original error. In every other case the message is
            ' shown.
            Try
                myTrans.Rollback("CierreCaja")
            Catch exc2 As Exception
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            MsgBox(exc.Message)
            Return False
        Finally
            ' This runs on every exit, including the early Returns, so the connection is always
            ' handed back to ser.
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Returns True when CAJACIERRE has at least one closing for the register, turn and company and
    ''' the comparison in forma holds. The comparison is between fechaCierre and the latest
    ''' FECCIERRE of that same register, turn and company. Query errors are shown and reported as
    ''' False.
    ''' </summary>
    Public Function VerificarCierre(ByVal numCaja As Long, ByVal codEmpresa As Long, ByVal fechaCierre As String, ByVal forma As String, ByVal CodTurno As Long) As Boolean
        Dim cmd As New SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader
        sql = ""
        ' forma is placed as raw SQL between the cast date and the subquery, so it has to be a
        ' comparison operator such as "<" or ">=". The comparison does not refer to the outer row,
        ' so the query returns either every closing of that register or none. For example, with
        ' "<=" and a date before the latest closing, rows come back and the result is True.
        sql = "SELECT C.NUMCIERRE FROM CAJACIERRE C WHERE C.NUMCAJA = " & numCaja & " AND C.CODTURNO = " & CodTurno & _
        " AND C.CODEMPRESA = " & codEmpresa & _
        " AND ( CAST(@FECHACIERRE AS DATETIME) " & forma & _
        " (SELECT MAX(CC.FECCIERRE) FROM CAJACIERRE CC " & _
        " WHERE CC.NUMCAJA = " & numCaja & _
        " AND CC.CODTURNO = " & CodTurno & _
        " AND CC.CODEMPRESA = " & codEmpresa & " )) "

        Try
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir
            cmd.Connection = cnn
            cmd.CommandText = sql
            ' The date is sent as text and converted by CAST on the server, so its format has to
            ' be one the server can parse.
            cmd.Parameters.AddWithValue("@FECHACIERRE", If(fechaCierre, ""))
            dr = cmd.ExecuteReader
            ' Only the presence of rows matters. Because of the Finally block, the reader and
            ' connection are closed even though the method returns from inside Try.
            If dr.HasRows = True Then
                Return True
            Else
                Return False
            End If
        Catch exc As Exception
            MsgBox(exc.ToString)
            Return False
        Finally
            ' dr stays Nothing when opening the connection or executing the query fails, and this
            ' check covers that case.
            If dr IsNot Nothing Then dr.Close()
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Returns True when a closing exists whose FECCIERRE equals the given date exactly, for the
    ''' register, turn and company. Errors are shown and reported as False.
    ''' </summary>
    Public Function VerificarCierreFecha(ByVal numCaja As Long, ByVal codEmpresa As Long, ByVal fechaCierre As String, ByVal forma As String, ByVal CodTurno As Long) As Boolean
        Dim cmd As New SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader
        sql = ""
        sql = "SELECT C.NUMCIERRE FROM CAJACIERRE C WHERE C.NUMCAJA = " & numCaja & " AND C.CODTURNO = " & CodTurno & _
        " AND C.CODEMPRESA = " & codEmpresa & _
        " AND C.FECCIERRE = CAST(@FECHACIERRE AS DATETIME) "
        Try
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@FECHACIERRE", If(fechaCierre, ""))
            dr = cmd.ExecuteReader
            If dr.HasRows = True Then
                Return True
            Else
                Return False
            End If
        Catch exc As Exception
            MsgBox(exc.ToString)
            Return False
        Finally
            If dr IsNot Nothing Then dr.Close()
            ser.Cerrar(cnn)
        End Try
    End Function


    ''' <summary>
    ''' Returns an open reader with the most recent exchange rate of each currency of the company.
    ''' The columns are the trimmed description, the collection and sale factors, and the date as
    ''' dd/mm/yyyy text. On error the message is shown and Nothing is returned.
    ''' </summary>
    Public Function RecorrerCotizacion(ByVal codigo_empresa As Integer) As SqlClient.SqlDataReader

        Dim cmd As New SqlClient.SqlCommand

        sql = ""
        ' The subquery takes the latest FECHAMOVIMIENTO per currency, so each currency appears
        ' once unless two rates share that latest date. A missing factor is returned as 0 and a
        ' missing date as an empty string.
        sql = "SELECT " & _
                    "RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
                    "ISNULL(C.FACTORCOBRO, 0) AS FACTORCOBRO, " & _
                    "ISNULL(C.FACTORVENTA, 0) AS FACTORVENTA, " & _
                    "ISNULL(CONVERT(VARCHAR(10), C.FECHAMOVIMIENTO, 103), '') AS FECHA " & _
                "FROM " & _
                    "MONEDA M, " & _
                    "COTIZACION C " & _
                "WHERE(M.CODMONEDA = C.CODMONEDA) " & _
                "AND M.CODEMPRESA = " & codigo_empresa & _
                " AND C.FECHAMOVIMIENTO = " & _
                "(SELECT MAX(CO.FECHAMOVIMIENTO) FROM COTIZACION CO WHERE CO.CODMONEDA = M.CODMONEDA)"

        Try
            cnn = New SqlClient.SqlConnection
            Dim stockMaximo As String
            cnn = ser.Abrir
            cmd.Connection = cnn
            cmd.CommandText = sql
            ' With CommandBehavior.CloseConnection, closing the returned reader also closes its
            ' connection. The caller owns the reader and has to close it.
            Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch exc As Exception
            MsgBox(exc.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Undoes the closing of a register and turn whose FECCIERRE equals fecha. It clears the
    ''' closing number from that closing's income and expense rows, deletes its saldo rows and
    ''' header, and logs the deletion, all in one transaction. Returns True after commit. On failure
    ''' it rolls back, shows the error and returns False.
    ''' </summary>
    Public Function EliminarCierre(ByVal numCaja As Long, ByVal fecha As String, ByVal codSucursal As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal codturno As Long, ByVal numcierre As Long) As Boolean
        Dim cmd As New SqlClient.SqlCommand
        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarCierreCaja")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Try
            sql = ""
            ' The closing number is looked up from the date, register, company and turn. If no
            ' closing matches, @NUMCIERRE is NULL, "= NULL" matches nothing, and the batch changes
            ' no rows but still succeeds. If more than one closing matches, the scalar subquery
            ' raises an error and the whole operation rolls back. The child rows are detached or
            ' deleted before the CAJACIERRE header is removed.
            sql = "DECLARE @NUMCIERRE NUMERIC(9) " & _
                  "SET @NUMCIERRE = " & _
                  "(SELECT NUMCIERRE FROM CAJACIERRE WHERE FECCIERRE = CAST(@FECHA" & _
                  " AS DATETIME) AND NUMCAJA = " & numCaja & _
                  " AND CODEMPRESA = " & codEmpresa & _
                  " AND CODTURNO = " & codturno & ") " & _
                  "UPDATE CAJAEGRESOS " & _
                  "SET NUMCIERRE = NULL " & _
                  "WHERE NUMCIERRE = @NUMCIERRE " & _
                  "UPDATE CAJAINGRESOS " & _
                  "SET NUMCIERRE = NULL " & _
                  "WHERE NUMCIERRE = @NUMCIERRE " & _
                  "DELETE FROM CAJASALDO " & _
                  "WHERE NUMCIERRE = @NUMCIERRE " & _
                  "DELETE FROM CAJACIERRE " & _
                  "WHERE NUMCIERRE = @NUMCIERRE "
            cmd.CommandText = sql
            ' The date travels as text and is cast to DATETIME on the server, so it has to match
            ' the stored FECCIERRE exactly.
            cmd.Parameters.AddWithValue("@FECHA", If(fecha, ""))
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            ' The audit row is written through the transactional command, after the batch's
            ' parameters have been cleared. It passes fecha twice, plus a deletion description.
            auditoria.InsertarMovimiento("Cierre de Caja", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSucursal, codEmpresa), "", "", "", "", "", fecha, fecha, "Eliminacion de cierre de Caja", importe, "", 0, 0, 1, codUsuario, codEmpresa, cmd)
            ' The commit covers both the deletion batch and the audit row written just before it.
            myTrans.Commit()
            Return True
        Catch exc As Exception
            Try
                myTrans.Rollback("EliminarCierreCaja")
            Catch exc2 As Exception
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            MsgBox(exc.Message)
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Returns an open reader with the saldo rows of the closing on Fecha_cierre for the register,
    ''' company and turn. Each row carries the opening number, payment method, currency, the two
    ''' rates, SALDOCIERRE as IMPORTE, and the closing number. On error the connection is closed and
    ''' Nothing is returned.
    ''' </summary>
    Public Function DsRecorrerFormasCobroCierre(ByVal numcaja As Long, ByVal codigo_empresa As Long, ByVal Fecha_cierre As String, ByVal codturno As Long) As SqlClient.SqlDataReader
        Dim cmd As New SqlClient.SqlCommand
        sql = ""
        ' The inner joins drop any saldo row whose currency or payment method has no match in
        ' MONEDA or TIPOFORMACOBRO.
        sql = "SELECT CCI.NUMAPERTURA,CS.CODFORCOBRO, RTRIM(TF.DESFORCOBRO) AS FORCOBRO, CS.CODMONEDA, " & _
                    "RTRIM(M.NUMMONEDA) AS MONEDA, CS.COTIZACION1, CS.COTIZACION2, CS.SALDOCIERRE AS IMPORTE, CCI.NUMCIERRE " & _
                "FROM CAJACIERRE CCI INNER JOIN CAJASALDO CS ON CCI.NUMCIERRE = CS.NUMCIERRE " & _
                "INNER JOIN MONEDA M ON CS.CODMONEDA = M.CODMONEDA " & _
                "INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = CS.CODFORCOBRO " & _
                "WHERE CCI.NUMCAJA = " & numcaja & _
                " AND CCI.CODEMPRESA = " & codigo_empresa & _
                " AND CCI.CODTURNO = " & codturno & _
                " AND CCI.FECCIERRE = CAST(@FECHACIERRE AS DATETIME) "

        Try
            cnn = New SqlClient.SqlConnection
            Dim stockMaximo As String
            cnn = ser.Abrir
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@FECHACIERRE", If(Fecha_cierre, ""))
            ' The caller must close the reader, and doing so releases the connection because of
            ' CloseConnection.
            Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch exc As Exception
            MsgBox(exc.ToString)
            ' Only the error path closes here, because on success the connection has to stay open
            ' for the returned reader.
            ser.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' RealizarCierre's loop uses this shared field as its counter.
    ''' </summary>
    Dim i As Integer
    ''' <summary>
    ''' VerificacionPrevia puts a new table here on each call and returns it.
    ''' </summary>
    Dim dt As DataTable
    ''' <summary>
    ''' Builds a table of products whose dispensed quantity exceeds what was already sold, with the
    ''' quantity and amount to invoice for each. It reads meter closings for desdeFecha, then
    ''' products in family '001' with stock at hastaFecha. Each condiciones* argument is spliced
    ''' into SQL after an existing condition, so it has to be empty or start with AND. On error the
    ''' message is shown and the rows built so far are returned.
    ''' </summary>
    Public Function VerificacionPrevia(ByVal desdeCaja As String, ByVal hastaCaja As String, _
                                         ByVal desdeFecha As String,
                                         ByVal hastaFecha As String, _
                                         ByVal codMoneda As Long, _
                                         ByVal moneda As String, _
                                         ByVal cotizacion As String, _
                                         ByVal canDecimales As Integer, _
                                         ByVal tipo As Integer, _
                                         ByVal condicionesIngreso As String, _
                                         ByVal condicionesEgreso As String, _
                                         ByVal condicionesIngresoFacturas As String, _
                                         ByVal condicionesCheques As String, _
                                         ByVal condicionesDepositos As String, _
                                         ByVal condicionesEstado As String, _
                                         ByVal condicionesEstadoFechaTipo As String, _
                                         ByVal condicionesVenta As String, _
                                         ByVal condicionesExpedicion As String, _
                                         ByVal EmiteResumen As String, _
                                         ByVal condicionesCierre As String, _
                                         ByVal condicionesDevolucion As String,
                                         ByVal PicosActivos As String, _
                                         ByVal condicionesCierreActual As String, _
                                         ByVal condicionesTransferencia As String, _
                                         ByVal condicionesCompras As String, _
                                         ByVal numapertura As String, _
                                         ByVal condicionesInventarioInicial As String, _
                                         ByVal condicionesInventarioFinal As String, _
                                         ByVal condicionesSaldoInicial As String, _
                                         ByVal desdeTurno As String,
                                         ByVal hastaTurno As String, _
                                         ByVal empcodigo As Long) As DataTable

        Dim cmd As New SqlClient.SqlCommand
        dt = New DataTable
        dt.Rows.Clear()
        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir
        Dim consolidacionFacturas As String
        Dim desde_Caja As Long
        Dim hasta_Caja As Long
        Dim stockMovConsumo As String
        Dim stockMovVenta As String
        Dim StockFaltante As String
        Dim numCaja As String
        Dim CodTurno As Long
        Dim cantidadTotalProducto As Decimal
        Dim condicionInventarioFinal As String
        Dim condicionInventarioActapertura As String
        Dim cotizacionConversion As String
        Dim PicosOff As String
        Dim PicosOn As String
        Dim incluirActaPicosOff As String
        Dim incluirActaPicosOn As String

        ' Appending this restricts the meter query to rows where MEDIDORES.ACTIVO = 1.
        PicosOn = " AND ME.ACTIVO = 1 "
        PicosOff = " AND XME.ACTIVO = 1 "
        Dim estado As Boolean
        estado = False
        Dim venta As Double
        Dim ventaCredito As Double
        Dim saldo As Double
        Dim cantidad As Double
        Dim colLin As System.Data.DataColumn
        Dim colCodigo As System.Data.DataColumn
        Dim colDescripcion As System.Data.DataColumn
        Dim colCantidad As System.Data.DataColumn
        Dim colCantidad_Credito As System.Data.DataColumn
        Dim colCantidad_Contado As System.Data.DataColumn
        Dim colCantidad_afacturar As System.Data.DataColumn
        Dim colPrecio As System.Data.DataColumn
        Dim colTotal_Importe As System.Data.DataColumn
        Dim tablaVentaCombustible As DataTable
        Dim saldoTotal As Double
        Dim cantidadTotal As Double
        Dim cant As Integer
        Dim lin As Integer
        Dim cantidadFacturar As Double
        Dim importe_A_FACTURAR As Double
        Dim cantidadAnulada As Double
        Dim ventaCombustibleVenta As Double
        Dim cantidadPurga As Double
        Dim purgataTotal As Double
        Dim fila As System.Data.DataRow
        Dim CantidadTotalIngresada As Long
        Dim CantDffCombustible As Double
        Dim ventaTotal As Double
        Dim faltantes As Double
        Dim faltantesTotal As Double
        Dim TotalImporteFinal As Long
        Dim CantTotalCombustible As Double

        Try
            estado = True
            ' The numCaja that Validar_Tabla returns for desdeCaja is concatenated into the meter
            ' query as the register filter.
            numCaja = sentFuncion.Validar_Tabla("NUMCAJA", "CAJA", "NUMEROCAJA", desdeCaja, empcodigo)

            '---------------------INGRESAR DATOS AL DATATABLE TABLA DE VENTAS POR CONSUMO Y VENTAS------------------------------
            sql = ""
            ' One row per meter saldo of the closings of this register on desdeFecha.
            ' IMPORTEINFORME is the closing reading. SALDOINICIAL is the reading of the same meter
            ' and currency in the latest other closing of this register, limited by
            ' condicionesSaldoInicial, or 0 if there is none. PRECIOVENTA is the highest list
            ' price among matching sales, falling back to the branch price in PRECIO. The
            ' CANTIDAD* columns sum credit, card, returned and credit-dispatch quantities for the
            ' meter's product.
            sql = "select CS.SALDOCIERRE as IMPORTE, CS.SALDOCIERRE AS IMPORTEINFORME, " & vbCrLf & _
            " PR.CODIGOBARRA, PR.DESPRODUCTO, " & vbCrLf & _
            vbCrLf & _
            "ISNULL((SELECT ISNULL(SUM(CI2.SALDOCIERRE), 0) AS SALDOINICIAL " & vbCrLf & _
            "FROM CAJASALDOMEDIDOR CI2 " & vbCrLf & _
            "INNER JOIN CAJACIERREMEDIDOR CC ON CC.NUMCIERRE = CI2.NUMCIERRE " & vbCrLf & _
            "WHERE CI2.CODMEDIDOR = CS.CODMEDIDOR " & vbCrLf & _
            "AND CI2.CODMONEDA = CS.CODMONEDA " & vbCrLf & _
            "AND CC.NUMCAJA = " & numCaja & " " & vbCrLf & _
            "AND CC.NUMCIERRE = (SELECT MAX(CIM.NUMCIERRE) " & vbCrLf & _
            "FROM CAJASALDOMEDIDOR CIM INNER JOIN CAJACIERREMEDIDOR CCM ON CCM.NUMCIERRE = CIM.NUMCIERRE " & vbCrLf & _
            "WHERE CIM.CODMEDIDOR = CS.CODMEDIDOR " & vbCrLf & _
            "AND CIM.CODMONEDA = CS.CODMONEDA " & vbCrLf & _
            "--AND CCM.CODTURNO <> CCI.CODTURNO " & vbCrLf & _
            "AND CCM.NUMCIERRE <> CCI.NUMCIERRE " & vbCrLf & _
            "" & condicionesSaldoInicial & " " & vbCrLf & _
            "AND CCM.NUMCAJA = CCI.NUMCAJA /*)*/ " & vbCrLf & _
            " AND CCM.FECCIERRE = (SELECT MAX(FECCIERRE) " & vbCrLf & _
            "FROM CAJASALDOMEDIDOR CIM INNER JOIN CAJACIERREMEDIDOR CCM ON CCM.NUMCIERRE = CIM.NUMCIERRE" & vbCrLf & _
            "WHERE CIM.CODMEDIDOR = CS.CODMEDIDOR " & vbCrLf & _
            "AND CIM.CODMONEDA = CS.CODMONEDA " & vbCrLf & _
            "--AND CCM.CODTURNO <> CCI.CODTURNO " & vbCrLf & _
            "AND CCM.NUMCIERRE <> CCI.NUMCIERRE " & vbCrLf & _
            "" & condicionesSaldoInicial & " " & vbCrLf & _
            "AND CCM.NUMCAJA = " & numCaja & " )   )   ),0) AS SALDOINICIAL, " & vbCrLf & _
            vbCrLf & _
            " isnull(CANTIDADPURGA, 0) as CANTIDADPURGA, " & vbCrLf & _
            " ME.CODPRODUCTO, " & vbCrLf & _
            " CS.CODMONEDA AS CODMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & vbCrLf & _
            " RTRIM(ME.NUMMEDIDOR) AS NUMMEDIDOR, RTRIM(ME.DESMEDIDOR) AS DESMEDIDOR, " & vbCrLf & _
            vbCrLf & _
            " ISNULL((SELECT (MAX(VD.PRECIOVENTALISTA)) FROM VENTAS V " & vbCrLf & _
            " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf & _
            " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf & _
            " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf & _
            " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf & _
            " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf & _
            " WHERE PR.CODPRODUCTO = ME.CODPRODUCTO " & vbCrLf & _
            " AND V.ESTADO = 0 " & vbCrLf & _
            " " & condicionesVenta & "),  " & vbCrLf & _
            " (Select ISNULL(((PV.PRECIOVENTA)), 0)  " & vbCrLf & _
            "  FROM PRECIO PV   " & vbCrLf & _
            "  INNER JOIN CAJA C ON C.NUMCAJA = CCI.NUMCAJA  " & vbCrLf & _
            "  INNER JOIN SUCURSAL S ON S.CODSUCURSAL = C.CODSUCURSAL   " & vbCrLf & _
            "   WHERE(PV.CODPRODUCTO = Me.CODPRODUCTO)  " & vbCrLf & _
            "  AND PV.CODSUCURSAL=S.CODSUCURSAL )  " & vbCrLf & _
            "  ) AS PRECIOVENTA, " & vbCrLf & _
            vbCrLf & _
            " ISNULL((SELECT ISNULL((MAX(VD.PRECIOVENTALISTA)), 0) FROM EXPEDICION V " & vbCrLf & _
            " INNER JOIN EXPEDICIONDETALLE VD ON VD.CODEXPEDICION = V.CODEXPEDICION " & vbCrLf & _
            " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf & _
            " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf & _
            " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf & _
            " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf & _
            " WHERE PR.CODPRODUCTO = ME.CODPRODUCTO " & vbCrLf & _
            " AND V.ESTADO = 0 " & vbCrLf & _
            " " & condicionesExpedicion & "),0) AS PRECIOVENTAEXP, " & vbCrLf & _
            vbCrLf & _
            " ISNULL((SELECT ISNULL((SUM(VD.CANTIDADVENTA)), 0) FROM VENTAS V " & vbCrLf & _
            " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf & _
            " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf & _
            " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf & _
            " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf & _
            " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf & _
            " WHERE PR.CODPRODUCTO = ME.CODPRODUCTO " & vbCrLf & _
            " AND V.ESTADO = 0 AND V.MODALIDADPAGO = 1 " & vbCrLf & _
            " " & condicionesVenta & "),0) AS CANTIDADCREDITOVENTA, " & vbCrLf & _
            vbCrLf & _
            " ISNULL((SELECT ISNULL((SUM(VD.CANTIDADVENTA)), 0) FROM VENTAS V " & vbCrLf & _
            " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf & _
            " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf & _
            " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf & _
            " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf & _
            " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf & _
            " WHERE PR.CODPRODUCTO = ME.CODPRODUCTO " & vbCrLf & _
            " AND V.ESTADO = 0 AND V.MODALIDADPAGO = 0 " & vbCrLf & _
            " " & condicionesVenta & "),0) AS CANTIDADCONTADOVENTA, " & vbCrLf & _
            vbCrLf & _
            " ISNULL((SELECT ISNULL((SUM(VD.CANTIDADDEVUELTA)), 0) FROM DEVOLUCION V " & vbCrLf & _
            " INNER JOIN DEVOLUCIONDETALLE VD ON VD.CODDEVOLUCION = V.CODDEVOLUCION " & vbCrLf & _
            " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf & _
            " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf & _
            " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf & _
            " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf & _
            " WHERE PR.CODPRODUCTO = ME.CODPRODUCTO " & vbCrLf & _
            " " & condicionesDevolucion & "),0) AS CANTIDADDEVUELTA, " & vbCrLf & _
            vbCrLf & _
            " ISNULL((SELECT ISNULL((SUM(VD.CANTIDADVENTA)), 0) FROM VENTAS V " & vbCrLf & _
            " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf & _
            " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf & _
            " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf & _
            " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf & _
            " INNER JOIN CAJAFACTURASCOBRADAS CFC ON CFC.CODVENTA = V.CODVENTA " & vbCrLf & _
            " INNER JOIN CAJAFORMACOBRO CF ON cf.CODINGRESO = CFC.CODINGRESO " & vbCrLf & _
            " INNER JOIN TIPOFORMACOBRO TF  ON CF.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
            " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf & _
            " WHERE PR.CODPRODUCTO = ME.CODPRODUCTO " & vbCrLf & _
            " AND TF.NUMFORCOBRO = 'TAR' AND V.ESTADO = 0 " & vbCrLf & _
            " " & condicionesVenta & "),0) AS CANTIDADVENTATARJETA, " & vbCrLf & _
            " " & vbCrLf & _
            " ISNULL((SELECT ISNULL((SUM(VD.CANTIDAD)), 0) FROM EXPEDICION V " & vbCrLf & _
            " INNER JOIN EXPEDICIONDETALLE VD ON VD.CODEXPEDICION = V.CODEXPEDICION " & vbCrLf & _
            " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf & _
            " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf & _
            " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf & _
            " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf & _
            " WHERE PR.CODPRODUCTO = ME.CODPRODUCTO AND V.MODALIDADPAGO = 1 AND V.MODALIDADPAGO = 1 " & vbCrLf & _
            " " & condicionesExpedicion & "),0) AS CANTIDADCREDITOEXPEDICION " & vbCrLf & _
            vbCrLf & _
            "FROM CAJACIERREMEDIDOR CCI INNER JOIN CAJASALDOMEDIDOR CS ON CCI.NUMCIERRE = CS.NUMCIERRE " & vbCrLf & _
            "INNER JOIN MONEDA M ON CS.CODMONEDA = M.CODMONEDA " & vbCrLf & _
            "INNER JOIN CAJA C ON C.NUMCAJA = CCI.NUMCAJA " & vbCrLf & _
            "INNER JOIN MEDIDORES ME ON ME.CODMEDIDOR = CS.CODMEDIDOR " & vbCrLf & _
            "/*LEFT OUTER JOIN PRECIO P ON P.CODPRODUCTO = ME.CODPRODUCTO AND P.CODSUCURSAL = C.CODSUCURSAL */  " & vbCrLf & _
            " INNER JOIN TURNO TU ON TU.CODTURNO = CCI.CODTURNO " & vbCrLf & _
            "INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = ME.CODPRODUCTO " & vbCrLf & _
            "WHERE CCI.NUMCAJA = " & numCaja & _
            " " & vbCrLf & _
            "AND CCI.CODEMPRESA = " & empcodigo & _
            " " & condicionesCierre & _
            " " & PicosOn & _
            " " & vbCrLf & _
            "AND CCI.FECCIERRE = CAST(@DESDEFECHA AS DATETIME) ORDER BY ME.CODPRODUCTO "
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.CommandTimeout = 900000000
            ' Only this query uses @DESDEFECHA. The parameter stays on the command when it is
            ' reused for the product query, which adds @HASTAFECHA.
            cmd.Parameters.AddWithValue("@DESDEFECHA", If(desdeFecha, ""))
            ' This reader has to be closed before the product query can run on the same
            ' connection.
            dr1 = cmd.ExecuteReader
            Dim saldoCaja As Double = 0
            Dim detVentasCombustible As System.Data.DataTable = New System.Data.DataTable("detVentasCombustible")
            Dim cantidadCredito As Double
            Dim cantidadFinal As Double
            Dim importeTotal As Double
            Dim saldoFinalFac As Double

            cant = 0
            detVentasCombustible = New System.Data.DataTable("detVentasCombustible")

            colLin = New System.Data.DataColumn("Lin", GetType(Long))
            colCodigo = New System.Data.DataColumn("Codigo", GetType(String))
            colDescripcion = New System.Data.DataColumn("Descripcion", GetType(String))
            colCantidad = New System.Data.DataColumn("Cantidad", GetType(String))
            colCantidad_Credito = New System.Data.DataColumn("Cantidad_Credito", GetType(String))
            colCantidad_Contado = New System.Data.DataColumn("Cantidad_Contado", GetType(String))
            colCantidad_afacturar = New System.Data.DataColumn("Cantidad_Afacturar", GetType(String))
            colPrecio = New System.Data.DataColumn("Precio", GetType(String))
            colTotal_Importe = New System.Data.DataColumn("Total_Importe", GetType(String))

            detVentasCombustible.Columns.Add(colLin)
            detVentasCombustible.Columns.Add(colCodigo)
            detVentasCombustible.Columns.Add(colDescripcion)
            detVentasCombustible.Columns.Add(colCantidad)
            detVentasCombustible.Columns.Add(colCantidad_Credito)
            detVentasCombustible.Columns.Add(colCantidad_Contado)
            detVentasCombustible.Columns.Add(colCantidad_afacturar)
            detVentasCombustible.Columns.Add(colPrecio)
            detVentasCombustible.Columns.Add(colTotal_Importe)

            ' Copy duplicates the columns while the table is still empty. The meter rows then go
            ' into detVentasCombustible, and the returned result rows go into dt, which has the
            ' same nine columns.
            dt = detVentasCombustible.Copy
            Dim ventaTotalDesc As Double
            While dr1.Read
                    If Not IsDBNull(dr1("IMPORTEINFORME")) Then
                        ' The sale price takes priority, and the dispatch price is the fallback.
                        ' Either one is divided by cotizacion and rounded to canDecimales
                        ' decimals. For example, 7450 / 1 with 0 decimals gives 7450. If both
                        ' prices are 0, importe_A_FACTURAR keeps the value from the previous meter
                        ' row, which is 0 before the first one.
                        If (dr1("PRECIOVENTA") > 0) Then
                            importe_A_FACTURAR = Math.Round(dr1("PRECIOVENTA") / cotizacion, canDecimales)
                        Else
                            If (dr1("PRECIOVENTAEXP") > 0) Then
                                importe_A_FACTURAR = Math.Round(dr1("PRECIOVENTAEXP") / cotizacion, canDecimales)
                            End If
                        End If

                        ' This credit total is used only by the arithmetic after the loop. The
                        ' product loop below replaces cantidadCredito with its own figure.
                        cantidadCredito = dr1("CANTIDADCREDITOVENTA") + dr1("CANTIDADVENTATARJETA") + dr1("CANTIDADCREDITOEXPEDICION") + dr1("CANTIDADDEVUELTA")
                        saldoCaja = dr1("IMPORTEINFORME")
                        cantidadAnulada = dr1("SALDOINICIAL")
                        cantidadPurga = dr1("CANTIDADPURGA")
                        ' The quantity dispensed by a meter is the closing reading minus the
                        ' previous reading minus the purge. For example, 15200 - 15000 - 20 = 180.
                        cantidadAnulada = saldoCaja - cantidadAnulada - cantidadPurga
                        cantidadTotal += cantidadAnulada
                        ' Rows are only ever appended, so index lin - 1 is the row just added.
                        lin = detVentasCombustible.Rows.Count + 1
                        fila = detVentasCombustible.NewRow()
                        fila("Lin") = lin
                        detVentasCombustible.Rows.Add(fila)
                        detVentasCombustible.Rows(lin - 1).Item("Codigo") = dr1("CODIGOBARRA")
                        detVentasCombustible.Rows(lin - 1).Item("Descripcion") = dr1("DESPRODUCTO")
                        detVentasCombustible.Rows(lin - 1).Item("Cantidad") = cantidadAnulada
                        detVentasCombustible.Rows(lin - 1).Item("Precio") = importe_A_FACTURAR
                        ' The line amount is rounded to whole units. For example, 180 × 7450 =
                        ' 1,341,000. The quantity columns are typed String, so these numbers are
                        ' stored as text and converted back when they are summed later.
                        detVentasCombustible.Rows(lin - 1).Item("Total_Importe") = Math.Round(cantidadAnulada * importe_A_FACTURAR, 0)
                    End If
                End While
                cantidadFinal = (cantidadTotal - cantidadCredito)
                importeTotal = Math.Round(cantidadFinal * importe_A_FACTURAR, 0)
                saldoFinalFac += importeTotal
                dr1.Close()


            '---------------------INGRESAR DATOS AL DATATABLE TABLA DE VENTAS POR CONSUMO Y VENTAS------------------------------
            estado = True

            ' desde_Caja, the value Validar_Tabla returns for desdeCaja with Codsucursal, becomes
            ' the branch code used for PRECIO and FN_STOCK_SUCURSAL in the next query.
            desde_Caja = sentFuncion.Validar_Tabla("Codsucursal", "CAJA", "NUMEROCAJA", desdeCaja, empcodigo)
            CodTurno = sentFuncion.Validar_Tabla("CODTURNO", "TURNO", "RTRIM(DESTURNO)", desdeTurno.Trim(), empcodigo)

            sql = ""

            ' One row per product of the company in family '001', ordered by description.
            ' CODIGOBARRAORDEN left-pads the barcode with zeros to 25 characters, so "123" gets 22
            ' zeros in front. Sales that appear in VENTASEXPEDICION are excluded from the sale
            ' quantities and amounts. STOCK_A_LA_FECHA comes from FN_STOCK_SUCURSAL for the branch
            ' at @HASTAFECHA.
            sql = " SELECT P.CODPRODUCTO,REPLICATE('0',25-LEN(RTRIM(P.CODIGOBARRA)))+LTRIM(RTRIM(P.CODIGOBARRA)) AS CODIGOBARRAORDEN, " & vbCrLf & _
                 " RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, RTRIM(P.DESPRODUCTO) AS DESCRIPCION, " & vbCrLf & _
                 " ISNULL(P.ULTIMOCOSTO,0) AS ULTIMOCOSTO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION, " & vbCrLf & _
                 " ISNULL((SELECT (MAX(VD.PRECIOVENTALISTA)) FROM VENTAS V " & vbCrLf & _
                 " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf & _
                 " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf & _
                 " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf & _
                 " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf & _
                 " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf & _
                 " WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                 " AND V.ESTADO = 0 " & vbCrLf & _
                 " " & condicionesVenta & "),  " & vbCrLf & _
                 " (Select ISNULL((MAX(PV.PRECIOVENTA)), 0)  " & vbCrLf & _
                 "  FROM PRECIO PV   " & vbCrLf & _
                 "   WHERE(PV.CODPRODUCTO = P.CODPRODUCTO)  " & vbCrLf & _
                 "  AND PV.CODSUCURSAL= " & desde_Caja & " )  " & vbCrLf & _
                 "  ) AS PRECIOVENTA, " & vbCrLf & _
                 " ISNULL((SELECT ISNULL((MAX(VD.PRECIOVENTALISTA)), 0) FROM EXPEDICION V " & vbCrLf & _
                 " INNER JOIN EXPEDICIONDETALLE VD ON VD.CODEXPEDICION = V.CODEXPEDICION " & vbCrLf & _
                 " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf & _
                 " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf & _
                 " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf & _
                 " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf & _
                 " WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                 " AND V.ESTADO = 0 " & vbCrLf & _
                 " " & condicionesExpedicion & "),0) AS PRECIOVENTAEXP, " & vbCrLf & _
                 vbCrLf & _
                 " ISNULL((SELECT ISNULL((SUM(VD.CANTIDADVENTA)), 0) FROM VENTAS V " & vbCrLf & _
                 " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf & _
                 " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf & _
                 " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf & _
                 " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf & _
                 " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf & _
                 " WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                 " AND V.ESTADO = 0 AND V.MODALIDADPAGO = 1 " & vbCrLf & _
                 " AND V.CODVENTA NOT IN (SELECT CODVENTA FROM VENTASEXPEDICION) " & vbCrLf & _
                 " " & condicionesVenta & "),0) AS CANTIDADCREDITOVENTA, " & vbCrLf & _
                 vbCrLf & _
                 " ISNULL((SELECT ISNULL((SUM(VD.CANTIDAD)), 0) FROM EXPEDICION V " & vbCrLf & _
                 " INNER JOIN EXPEDICIONDETALLE VD ON VD.CODEXPEDICION = V.CODEXPEDICION " & vbCrLf & _
                 " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf & _
                 " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf & _
                 " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf & _
                 " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf & _
                 " WHERE PR.CODPRODUCTO = P.CODPRODUCTO AND V.MODALIDADPAGO = 1 AND V.MODALIDADPAGO = 1 " & vbCrLf & _
                 " " & condicionesExpedicion & "),0) AS CANTIDADCREDITOEXPEDICION, " & vbCrLf & _
                 vbCrLf & _
                 " ISNULL((SELECT ISNULL((SUM(VD.CANTIDADVENTA)), 0) FROM VENTAS V" & vbCrLf & _
                 " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf & _
                 " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf & _
                 " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf & _
                 " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf & _
                 " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf & _
                 " WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                 " AND V.ESTADO = 0 AND V.MODALIDADPAGO = 0 " & vbCrLf & _
                 " AND V.CODVENTA NOT IN (SELECT CODVENTA FROM VENTASEXPEDICION) " & vbCrLf & _
                 " " & condicionesVenta & "),0) AS CANTIDADCONTADOVENTA, " & vbCrLf & _
                 vbCrLf & _
                 " ISNULL((SELECT ISNULL((SUM(ROUND(VD.IMPORTELINEA,0))), 0) FROM VENTAS V" & vbCrLf & _
                 " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf & _
                 " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf & _
                 " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf & _
                 " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf & _
                 " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf & _
                 " WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                 " AND V.ESTADO = 0 AND V.MODALIDADPAGO = 1 " & vbCrLf & _
                 " AND V.CODVENTA NOT IN (SELECT CODVENTA FROM VENTASEXPEDICION) " & vbCrLf & _
                 " " & condicionesVenta & "),0) AS TOTALIMPORTECREDITO, " & vbCrLf & _
                 vbCrLf & _
                 " ISNULL((SELECT ISNULL((SUM(ROUND(VD.IMPORTELINEA,0))), 0) FROM EXPEDICION V " & vbCrLf & _
                 " INNER JOIN EXPEDICIONDETALLE VD ON VD.CODEXPEDICION = V.CODEXPEDICION " & vbCrLf & _
                 " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf & _
                 " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf & _
                 " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf & _
                 " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf & _
                 " WHERE PR.CODPRODUCTO = P.CODPRODUCTO AND V.MODALIDADPAGO = 1 " & vbCrLf & _
                 " " & condicionesExpedicion & "),0) AS TOTALIMPORTECREDITOEXPEDICION, " & vbCrLf & _
                 vbCrLf & _
                 " ISNULL((SELECT ISNULL((SUM(ROUND(VD.IMPORTELINEA,0))), 0) FROM VENTAS V " & vbCrLf & _
                 " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf & _
                 " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf & _
                 " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf & _
                 " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf & _
                 " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf & _
                 " WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                 " AND V.ESTADO = 0 AND V.MODALIDADPAGO = 0 " & vbCrLf & _
                 " AND V.CODVENTA NOT IN (SELECT CODVENTA FROM VENTASEXPEDICION) " & vbCrLf & _
                 " " & condicionesVenta & "),0) AS TOTALIMPORTECONTADO, I.COHEFICIENTE, " & vbCrLf & _
                 vbCrLf & _
                 " ISNULL((SELECT ISNULL((SUM(ROUND(VD.IMPORTELINEA*VD.DESCUENTO/100,0))), 0) FROM EXPEDICION V " & vbCrLf & _
                 " INNER JOIN EXPEDICIONDETALLE VD ON VD.CODEXPEDICION = V.CODEXPEDICION " & vbCrLf & _
                 " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf & _
                 " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf & _
                 " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf & _
                 " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf & _
                 " WHERE PR.CODPRODUCTO = P.CODPRODUCTO AND V.MODALIDADPAGO = 1 " & vbCrLf & _
                 " " & condicionesExpedicion & "),0) AS TOTALIMPORTEDESCUENTOEXPEDICION, " & vbCrLf & _
                 vbCrLf & _
                 " ISNULL((SELECT ISNULL(SUM(VD.IMPORTEDESCUENTO),0) FROM VENTAS V " & vbCrLf & _
                 " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf & _
                 " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf & _
                 " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf & _
                 " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf & _
                 " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf & _
                 " WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                 " AND V.ESTADO = 0 /*AND V.MODALIDADPAGO = 0*/ " & vbCrLf & _
                 " AND V.CODVENTA NOT IN (SELECT CODVENTA FROM VENTASEXPEDICION) " & vbCrLf & _
                 " " & condicionesVenta & "),0) AS TOTALIMPORTEDESCUENTOVENTA, " & vbCrLf & _
                 vbCrLf & _
                 " ISNULL((SELECT ISNULL(SUM(VD.IMPORTEDESCUENTO),0) FROM VENTAS V " & vbCrLf & _
                 " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf & _
                 " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf & _
                 " INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf & _
                 " INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf & _
                 " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA = V.NUMAPERTURA " & vbCrLf & _
                 " WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                 " AND V.ESTADO = 0 AND V.MODALIDADPAGO = 0 " & vbCrLf & _
                 " AND V.CODVENTA NOT IN (SELECT CODVENTA FROM VENTASEXPEDICION) " & vbCrLf & _
                 " " & condicionesVenta & "),0) AS TOTALIMPORTEDESCUENTOVENTA_CONTADO, " & vbCrLf & _
                 vbCrLf & _
                 " " & vbCrLf & _
                 "(SELECT DBO.[FN_STOCK_SUCURSAL](" & desde_Caja & ",P.CODPRODUCTO,@HASTAFECHA)) AS STOCK_A_LA_FECHA" & vbCrLf & _
                 vbCrLf & _
                 "FROM PRODUCTOS P  " & vbCrLf & _
                 "INNER JOIN FAMILIA F ON P.CODFAMILIA = F.CODFAMILIA " & vbCrLf & _
                 "INNER JOIN IVA I ON I.CODIVA = P.CODIVA " & vbCrLf & _
                 "WHERE P.CODEMPRESA = " & empcodigo & vbCrLf & _
                 "AND F.NUMFAMILIA = '001' " & vbCrLf & _
                 "ORDER BY DESPRODUCTO "

            cmd.CommandText = sql
            ' The same command object is reused, so @DESDEFECHA from the first query is still
            ' attached when this query runs.
            cmd.Parameters.AddWithValue("@HASTAFECHA", If(hastaFecha, ""))
            dr1 = cmd.ExecuteReader
            While dr1.Read
                ' Products with zero stock at hastaFecha are skipped. Any non-zero stock, negative
                ' included, is processed.
                If dr1("STOCK_A_LA_FECHA") <> 0 Then
                    cantidadCredito = dr1("CANTIDADCREDITOVENTA") + dr1("CANTIDADCREDITOEXPEDICION")
                    saldoCaja = dr1("CANTIDADCONTADOVENTA")
                    venta = dr1("PRECIOVENTA")
                    Dim cantidadVenta As Double = 0
                    Dim importeVenta As Double = 0
                    Dim j As Long
                    ' A product can have several meters. All meter rows whose trimmed barcode
                    ' equals the product's barcode are summed. The trim is needed because the
                    ' meter query returns CODIGOBARRA untrimmed, while this query trims it.
                    For j = 0 To detVentasCombustible.Rows.Count - 1
                        If detVentasCombustible.Rows(j).Item("CODIGO").ToString.Trim = dr1("CODIGOBARRA") Then
                            cantidadVenta += detVentasCombustible.Rows(j).Item("cantidad")
                            importeVenta = importeVenta + detVentasCombustible.Rows(j).Item("Total_Importe")
                        End If
                    Next
                    ' The quantity to invoice is the dispensed quantity minus credit sales and
                    ' credit dispatches minus cash sales. For example, 180 - 50 - 100 = 30.
                    ventaTotal = cantidadVenta - cantidadCredito - saldoCaja
                    ' A row is added only when that difference, rounded to 5 decimals, is above 1.
                    ' A shortfall of exactly 1 or less, or a negative one, produces no row.
                    If Math.Round(ventaTotal, 5) > 1 Then
                        lin = dt.Rows.Count + 1
                        fila = dt.NewRow()
                        fila("Lin") = lin
                        dt.Rows.Add(fila)
                        dt.Rows(lin - 1).Item("Codigo") = dr1("CODIGOBARRA")
                        dt.Rows(lin - 1).Item("Descripcion") = dr1("DESCRIPCION")
                        dt.Rows(lin - 1).Item("Cantidad") = cantidadVenta
                        dt.Rows(lin - 1).Item("Cantidad_Credito") = Math.Round(cantidadCredito, 5)
                        dt.Rows(lin - 1).Item("Cantidad_Contado") = Math.Round(saldoCaja, 5)
                        dt.Rows(lin - 1).Item("Cantidad_Afacturar") = Math.Round(ventaTotal, 5)
                        dt.Rows(lin - 1).Item("Precio") = venta
                        ' This amount uses PRECIOVENTA as read, without the division by cotizacion
                        ' applied to the meter rows. For example, 30 × 7450 = 223,500.
                        dt.Rows(lin - 1).Item("Total_Importe") = Math.Round(Math.Round(ventaTotal, 5) * venta, 0)
                    End If
                End If
            End While
            dr1.Close()
            cnn.Close()
        Catch exc As Exception
            ' After an error the method still returns dt, holding whatever rows were added before
            ' the failure.
            MsgBox(exc.ToString)
        Finally
            cnn.Close()
            ser.Cerrar(cnn)
        End Try
        ' The returned table is the same object that is stored in the dt field.
        Return dt
    End Function
End Class
