' Records, checks, edits and removes meter closings for a cash register and reads back closings
' and the latest exchange rates. A closing is a header row in CAJACIERREMEDIDOR plus one
' CAJASALDOMEDIDOR row per meter and currency. Each writing method opens a connection, begins a
' serializable transaction and runs one batch built from a DataTable. It then logs through the
' audit helper on the same command, commits or rolls back, and closes the connection. The
' connection, transaction, SQL text and per-row values are class fields, so calls on one instance
' share them and must not overlap.
Imports Funcion
Public Class CierreMedidor
    Dim ser As New BD.ABD
    Dim sentFuncion As New Funcion.Funcion
    Dim auditoria As New SentAuditoria.Auditoria
    Dim sql As String
    ''' <summary>
    ''' Set by each writing method and read again in its Catch block for the rollback, so it must
    ''' belong to the same call.
    ''' </summary>
    Dim myTrans As SqlClient.SqlTransaction
    Dim cmd As SqlClient.SqlCommand
    Dim ds As DataSet
    Dim dr As SqlClient.SqlDataReader
    Dim da As SqlClient.SqlDataAdapter
    ''' <summary>
    ''' Replaced by every method; the two methods returning a reader leave it open inside that
    ''' reader.
    ''' </summary>
    Dim cnn As SqlClient.SqlConnection
    Dim strFecha As String
    Dim formato As New System.Globalization.CultureInfo("es-PY", True)
    Dim fecha, b As Date
    ''' <summary>
    ''' After a loop these hold the last DataTable row's values, which the audit calls read.
    ''' EliminarCierre passes importe as left by an earlier call on this instance, or Nothing if
    ''' there was none.
    ''' </summary>
    Dim cotizacion1, cotizacion2, importe, moneda, purga As String
    Dim i As Integer
    ''' <summary>
    ''' Creates a new closing with the next number and one balance row per DataTable row, all in one
    ''' transaction, and returns True only after the commit. It returns False after a failure.
    ''' </summary>
    Public Function RealizarCierre(ByVal numCaja As Long, ByVal codCobrador As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal fechaCierre As String, ByVal dtSaldo As DataTable, ByVal codsucursal As Long, ByVal codTurno As Long) As Boolean
        Dim cmd As New SqlClient.SqlCommand
        cnn = New SqlClient.SqlConnection()
        ' The connection from ser.Abrir must already be open, since a transaction is begun on it
        ' at once. Opening and BeginTransaction sit outside the Try, so a failure there reaches
        ' the caller as an exception with no message box.
        cnn = ser.Abrir()
        myTrans = cnn.BeginTransaction(IsolationLevel.Serializable, "CierreCaja")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Try
            ' The number is taken inside the transaction, with the table locked until it ends, so
            ' two registers closing at the same time get different numbers. A result of zero is
            ' taken as 1, so the first closing gets number 1.
            cmd.CommandText = "SELECT ISNULL(MAX(NUMCIERRE), 0) + 1 FROM CAJACIERREMEDIDOR WITH (UPDLOCK, HOLDLOCK)"
            Dim nummaximo As Long = cmd.ExecuteScalar()
            If nummaximo = 0 Then nummaximo = 1
            sql = ""
            ' The header and all balance rows go to the server as one batch. @ULTIMAFECHA is only
            ' ever NULL, so FECAPERTURA is stored empty. Every balance row writes a literal 0 as
            ' SALDOINICIAL.
            sql = " DECLARE @ULTIMAFECHA AS DATETIME " & vbCrLf & _
                  "       DECLARE @SALDOINICIAL NUMERIC(18,5) " & vbCrLf & _
                  vbCrLf & _
                  "       SET     @ULTIMAFECHA = NULL " & vbCrLf & _
                  vbCrLf & _
                  "       set @SALDOINICIAL = NULL " & vbCrLf & _
                  "       INSERT INTO CAJACIERREMEDIDOR " & vbCrLf & _
                  "       (NUMCIERRE, NUMCAJA, CODUSUARIO, CODEMPRESA, CODCOBRADOR, " & vbCrLf & _
                  "       FECAPERTURA, FECCIERRE, FECGRA,CODTURNO) " & vbCrLf & _
                  "       VALUES " & vbCrLf & _
                  "       (" & nummaximo & ", " & numCaja & ", " & codUsuario & ", " & codEmpresa & ", " & codCobrador & ", " & vbCrLf & _
                  "       @ULTIMAFECHA, @FECCIERRE, GETDATE(), " & codTurno & ") " & vbCrLf & vbCrLf
            ' The closing date is sent as text and converted by SQL Server, so its format must be
            ' one the server's date settings accept.
            cmd.Parameters.AddWithValue("@FECCIERRE", fechaCierre)
            For i = 0 To dtSaldo.Rows.Count - 1
                cotizacion1 = dtSaldo.Rows(i)("COTIZACION1")
                ' Turns comma-decimal text into the dot-decimal form the server reads: "1.234,50"
                ' becomes "1234,50" and then "1234.50". Values must arrive in that style, because
                ' "12.5" would become "125".
                cotizacion1 = cotizacion1.Replace(".", "")
                cotizacion1 = cotizacion1.Replace(",", ".")
                cotizacion2 = dtSaldo.Rows(i)("COTIZACION2")
                cotizacion2 = cotizacion2.Replace(".", "")
                cotizacion2 = cotizacion2.Replace(",", ".")
                ' Kept unconverted, because the audit call uses it to look up the currency
                ' description.
                moneda = dtSaldo.Rows(i)("CODMONEDA")
                importe = dtSaldo.Rows(i)("CANTIDAD")
                importe = importe.Replace(".", "")
                importe = importe.Replace(",", ".")
                purga = dtSaldo.Rows(i)("PURGA")
                purga = purga.Replace(".", "").Replace(",", ".")
                ' Each row appends its own INSERT whose parameters carry the row index, e.g. row 2
                ' uses @IMPORTE_2, so the names stay unique within the batch. The meter and
                ' currency codes are placed into the text as they stand.
                sql &= "   insert into CAJASALDOMEDIDOR " & vbCrLf & _
                       "   (NUMCIERRE, CODMEDIDOR, CODMONEDA, COTIZACION1, COTIZACION2, " & vbCrLf & _
                        "   SALDOINICIAL, SALDOCIERRE, CANTIDADPURGA) " & vbCrLf & _
                       "   values (" & nummaximo & ", " & dtSaldo.Rows(i)("CODMEDIDOR") & _
                       ",    " & dtSaldo.Rows(i)("CODMONEDA") & ", @COTIZACION1_" & i & ",    " & _
                       "@COTIZACION2_" & i & ", 0, @IMPORTE_" & i & ", @PURGA_" & i & ") " & vbCrLf
                cmd.Parameters.AddWithValue("@COTIZACION1_" & i, cotizacion1)
                cmd.Parameters.AddWithValue("@COTIZACION2_" & i, cotizacion2)
                cmd.Parameters.AddWithValue("@IMPORTE_" & i, importe)
                cmd.Parameters.AddWithValue("@PURGA_" & i, purga)
            Next
            ' With an empty DataTable the batch holds only the header INSERT, so a closing with no
            ' balances is saved.
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            ' The audit call receives this same command, which carries the open transaction.
            ' Clearing first leaves none of the batch's parameters on it.
            cmd.Parameters.Clear()
            ' Only the last row's currency, rates and amount reach the audit record, along with
            ' the number of rows saved.
            auditoria.InsertarMovimiento("Cierre de Caja Medidor", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codsucursal, codEmpresa), "", " Cierre Nro.: " & nummaximo, sentFuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", moneda, codEmpresa), cotizacion1, cotizacion2, fechaCierre, "", "", importe, dtSaldo.Rows.Count, 1, 0, 0, codUsuario, codEmpresa, cmd)
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                ' Undoes the header and every balance row together, so a failed batch or audit
                ' leaves no partial closing.
                myTrans.Rollback("CierreCaja")
            Catch
                ' If the rollback itself fails while the transaction still holds a connection,
                ' False is returned without showing the original error. Otherwise the error is
                ' shown before returning False.
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            MsgBox(ex.Message)
            Return False
        Finally
            ' Runs after a commit and after both failure returns, so the connection is closed in
            ' each of those cases.
            ser.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when this register, turn and company already has closings and the given date
    ''' satisfies the comparison in forma against the latest FECCIERRE. Passing "&lt;=", for
    ''' instance, reports whether the date is not after the last closing.
    ''' </summary>
    Function VerificarCierre(ByVal numCaja As Long, ByVal codEmpresa As Long, ByVal fechaCierre As String, ByVal forma As String, ByVal CodTurno As Long) As Boolean
        Dim dr As SqlClient.SqlDataReader
        Dim cmd As New SqlClient.SqlCommand
        sql = ""
        ' forma is placed between the two operands as SQL text, so it must be a comparison
        ' operator. The subquery is not tied to C, so all of the register's closings match or none
        ' do. With no closings, MAX is NULL, no row matches and the result is False.
        sql = "SELECT C.NUMCIERRE FROM CAJACIERREMEDIDOR C WHERE C.NUMCAJA = " & numCaja & " AND C.CODTURNO = " & CodTurno & " AND C.CODEMPRESA = " & codEmpresa & _
        " AND ( CAST(@FECHACIERRE AS DATETIME) " & forma & " (SELECT MAX(CC.FECCIERRE) FROM CAJACIERREMEDIDOR CC " & _
        " WHERE CC.NUMCAJA = " & numCaja & " AND CC.CODTURNO = " & CodTurno & " AND CC.CODEMPRESA = " & codEmpresa & " )) "
        Try
            cnn = New SqlClient.SqlConnection()
            cnn = ser.Abrir()
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@FECHACIERRE", fechaCierre)
            dr = cmd.ExecuteReader
            ' Only whether a row exists matters; NUMCIERRE itself is not read.
            If dr.HasRows = True Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        Finally
            ' Finally still runs after the Return inside Try, so the reader is closed before its
            ' connection. On errors dr can be Nothing, hence the check.
            If Not dr Is Nothing Then dr.Close()
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Returns True when a closing for this register, turn and company has FECCIERRE equal to the
    ''' given date. The match is exact, so a stored time of day must appear in the text as well.
    ''' </summary>
    Function VerificarCierreFecha(ByVal numCaja As Long, ByVal codEmpresa As Long, ByVal fechaCierre As String, ByVal forma As String, ByVal CodTurno As Long) As Boolean
        Dim dr As SqlClient.SqlDataReader
        Dim cmd As New SqlClient.SqlCommand
        sql = ""
        sql = "SELECT C.NUMCIERRE FROM CAJACIERREMEDIDOR C WHERE C.NUMCAJA = " & numCaja & " AND C.CODTURNO = " & CodTurno & " AND C.CODEMPRESA = " & codEmpresa & _
        " AND C.FECCIERRE = CAST(@FECHACIERRE AS DATETIME) "
        Try
            cnn = New SqlClient.SqlConnection()
            cnn = ser.Abrir()
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@FECHACIERRE", fechaCierre)
            dr = cmd.ExecuteReader
            If dr.HasRows = True Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        Finally
            If Not dr Is Nothing Then dr.Close()
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Returns an open reader with, per currency of the company, the rate row dated at that
    ''' currency's latest FECHAMOVIMIENTO.
    ''' </summary>
    Public Function RecorrerCotizacion(ByVal codigo_empresa As Integer) As SqlClient.SqlDataReader
        Dim cmd As New SqlClient.SqlCommand
        Dim fecha_grabada As String
        sql = ""
        ' Missing factors come back as 0, and the date as dd/mm/yyyy text through style 103. If
        ' two rate rows share the latest date, that currency appears twice. The inner MAX is
        ' filtered only by currency, not by company.
        sql = "SELECT RTRIM(M.DESMONEDA) AS DESMONEDA, ISNULL(C.FACTORCOBRO, 0) AS FACTORCOBRO," & _
              " ISNULL(C.FACTORVENTA, 0) AS FACTORVENTA, ISNULL(CONVERT(VARCHAR(10), C.FECHAMOVIMIENTO, 103), '') AS FECHA" & _
              " FROM MONEDA M, COTIZACION C" & _
              " WHERE(M.CODMONEDA = C.CODMONEDA) AND M.CODEMPRESA = " & codigo_empresa & _
              " AND C.FECHAMOVIMIENTO = (SELECT MAX(CO.FECHAMOVIMIENTO) FROM COTIZACION CO" & _
              " WHERE CO.CODMONEDA = M.CODMONEDA)"
        Try
            cnn = New SqlClient.SqlConnection()
            cnn = ser.Abrir()
            cmd.Connection = cnn
            cmd.CommandText = sql
            ' The reader is returned open on its connection, so the caller has to close it, which
            ' closes the connection too. After an error the result is Nothing.
            Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            MsgBox(ex.ToString)
            ser.Cerrar(cnn)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Deletes the closing of this register, company and turn whose FECCIERRE equals the given
    ''' date, together with its balance rows, and logs the deletion.
    ''' </summary>
    Public Function EliminarCierre(ByVal numCaja As Long, ByVal fecha As String, ByVal codSucursal As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal codturno As Long, ByVal numcierre As Long) As Boolean
        Dim cmd As New SqlClient.SqlCommand
        cnn = New SqlClient.SqlConnection()
        cnn = ser.Abrir()
        myTrans = cnn.BeginTransaction(IsolationLevel.Serializable, "EliminarCierreCaja")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Try
            sql = ""
            ' The closing number is looked up in the same batch. If no closing matches, @NUMCIERRE
            ' stays NULL, both DELETEs remove nothing, and the method still audits, commits and
            ' returns True. If more than one closing matches, the subquery raises an error and
            ' everything is rolled back. Balance rows are deleted before their header.
            sql = "DECLARE @NUMCIERRE NUMERIC(9) SET @NUMCIERRE = (SELECT NUMCIERRE FROM CAJACIERREMEDIDOR WHERE FECCIERRE = CAST(@FECHA" & _
                  " AS DATETIME) AND NUMCAJA = " & numCaja & " AND CODEMPRESA = " & codEmpresa & " AND CODTURNO = " & codturno & ") " & _
                  "DELETE FROM CAJASALDOMEDIDOR WHERE NUMCIERRE = @NUMCIERRE " & _
                  "DELETE FROM CAJACIERREMEDIDOR WHERE NUMCIERRE = @NUMCIERRE "

            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@FECHA", fecha)
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()
            ' Goes through the same command and transaction as the delete, so a failed audit also
            ' undoes the deletion.
            auditoria.InsertarMovimiento("Cierre de Medidores", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSucursal, codEmpresa), "", "", "", "", "", fecha, fecha, "Eliminacion de cierre de Medidores", importe, "", 0, 0, 1, codUsuario, codEmpresa, cmd)
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("EliminarCierreCaja")
            Catch
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            MsgBox(ex.Message)
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Replaces the balance rows of the existing closing numcierre with the rows of dtSaldo,
    ''' leaving its header untouched. Each new row gets an opening balance taken from an earlier
    ''' closing of the same register.
    ''' </summary>
    Public Function RealizarModificacionCierre(ByVal numCaja As Long, ByVal fecha As String, ByVal codSucursal As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal codturno As Long, ByVal numcierre As Long, ByVal dtSaldo As DataTable) As Boolean
        Dim cmd As New SqlClient.SqlCommand
        cnn = New SqlClient.SqlConnection()
        cnn = ser.Abrir()
        myTrans = cnn.BeginTransaction(IsolationLevel.Serializable, "EliminarCierreCaja")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Try
            sql = ""
            ' The old rows are removed in the same transaction, so any later failure brings them
            ' back through the rollback.
            sql = "DELETE FROM CAJASALDOMEDIDOR WHERE NUMCIERRE = " & numcierre & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            ' Declared once for the whole batch and reassigned before each row's INSERT.
            sql = "DECLARE @SALDOINICIAL NUMERIC(18,5) " & vbCrLf
            For i = 0 To dtSaldo.Rows.Count - 1
                cotizacion1 = dtSaldo.Rows(i)("COTIZACION1")
                cotizacion1 = cotizacion1.Replace(".", "").Replace(",", ".")
                cotizacion2 = dtSaldo.Rows(i)("COTIZACION2")
                cotizacion2 = cotizacion2.Replace(".", "").Replace(",", ".")
                importe = dtSaldo.Rows(i)("CANTIDAD")
                importe = importe.Replace(".", "").Replace(",", ".")
                purga = dtSaldo.Rows(i)("PURGA")
                purga = purga.Replace(".", "").Replace(",", ".")
                ' Opening balance is the SALDOCIERRE of the closing that is both the
                ' highest-numbered and the latest-dated for this meter, currency and register
                ' among those numbered before this one. If those are two different closings, or
                ' none exists, SUM sees no rows and ISNULL gives 0.
                sql &= "   SET     @SALDOINICIAL = " & _
                       vbCrLf & "                           (SELECT ISNULL(SUM(CI.SALDOCIERRE), 0) AS SALDOINICIAL " & vbCrLf & _
                              "                           FROM CAJASALDOMEDIDOR CI INNER JOIN CAJACIERREMEDIDOR CC ON CC.NUMCIERRE = CI.NUMCIERRE " & vbCrLf & _
                              "                           WHERE CI.CODMEDIDOR = " & dtSaldo.Rows(i)("CODMEDIDOR") & " " & vbCrLf & _
                              "                           AND CI.CODMONEDA = " & dtSaldo.Rows(i)("CodMoneda") & " " & vbCrLf & _
                              "                           AND CC.NUMCAJA = " & numCaja & " " & vbCrLf & _
                              "                           AND CC.NUMCIERRE = (SELECT MAX(CIM.NUMCIERRE) " & vbCrLf & _
                              "                           FROM CAJASALDOMEDIDOR CIM INNER JOIN CAJACIERREMEDIDOR CCM ON CCM.NUMCIERRE = CIM.NUMCIERRE " & vbCrLf & _
                              "                           WHERE CIM.CODMEDIDOR = " & dtSaldo.Rows(i)("CODMEDIDOR") & " " & vbCrLf & _
                              "                           AND CIM.CODMONEDA = " & dtSaldo.Rows(i)("CodMoneda") & " " & vbCrLf & _
                              "                           AND CCM.NUMCAJA = " & numCaja & " AND CCM.NUMCIERRE < " & numcierre & " ) " & vbCrLf & _
                              "                           AND CC.FECCIERRE = (SELECT MAX(FECCIERRE) " & vbCrLf & _
                              "                           FROM CAJASALDOMEDIDOR CIM INNER JOIN CAJACIERREMEDIDOR CCM ON CCM.NUMCIERRE = CIM.NUMCIERRE " & vbCrLf & _
                              "                           WHERE CIM.CODMEDIDOR = " & dtSaldo.Rows(i)("CODMEDIDOR") & " " & vbCrLf & _
                              "                           AND CIM.CODMONEDA = " & dtSaldo.Rows(i)("CodMoneda") & " " & vbCrLf & _
                              "                           AND CCM.NUMCAJA = " & numCaja & " AND CCM.NUMCIERRE < " & numcierre & " ) ) " & vbCrLf & _
                       "   INSERT INTO CAJASALDOMEDIDOR " & vbCrLf & _
                       "   (NUMCIERRE, CODMEDIDOR, CODMONEDA, COTIZACION1, COTIZACION2, " & vbCrLf & _
                       "   SALDOINICIAL, SALDOCIERRE, CANTIDADPURGA) " & vbCrLf & _
                       "   VALUES " & vbCrLf & _
                       "   (" & numcierre & ", " & dtSaldo.Rows(i)("CODMEDIDOR") & ", " & dtSaldo.Rows(i)("CODMONEDA") & ", " & _
                       "@COTIZACION1_" & i & ", @COTIZACION2_" & i & ", " & vbCrLf & _
                       "   @SALDOINICIAL, @IMPORTE_" & i & ", @PURGA_" & i & ") " & vbCrLf & vbCrLf
                ' Same per-row parameter naming as in RealizarCierre, so one command carries the
                ' values of every row.
                cmd.Parameters.AddWithValue("@COTIZACION1_" & i, cotizacion1)
                cmd.Parameters.AddWithValue("@COTIZACION2_" & i, cotizacion2)
                cmd.Parameters.AddWithValue("@IMPORTE_" & i, importe)
                cmd.Parameters.AddWithValue("@PURGA_" & i, purga)
            Next
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()
            ' The audit records only the last row's amount, and shares the transaction so a
            ' failure here undoes the replacement.
            auditoria.InsertarMovimiento("Cierre de Medidores", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSucursal, codEmpresa), "", "", "", "", "", fecha, fecha, "Modificacion de cierre de Medidores", importe, "", 0, 1, 0, codUsuario, codEmpresa, cmd)
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("EliminarCierreCaja")
            Catch
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            MsgBox(ex.Message)
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Returns an open reader with the balance rows of the closing for this register, company, turn
    ''' and date, joined to the meter and currency tables.
    ''' </summary>
    Function DsRecorrerFormasCobroCierre(ByVal numcaja As Long, ByVal codigo_empresa As Long, ByVal Fecha_cierre As String, ByVal codturno As Long) As SqlClient.SqlDataReader
        Dim cmd As New SqlClient.SqlCommand
        Dim fecha_grabada As String
        sql = ""
        ' The aliases CODMEDIDOR, CODMONEDA, COTIZACION1, COTIZACION2, CANTIDAD and PURGA match
        ' the column names that RealizarCierre and RealizarModificacionCierre read from dtSaldo. A
        ' missing purge amount comes back as 0.
        sql = " select CS.CODMEDIDOR, rtrim(ME.DESMEDIDOR) as MEDIDOR, " & _
              " CS.CODMONEDA, rtrim(M.NUMMONEDA) as MONEDA, " & _
              " CS.COTIZACION1, CS.COTIZACION2, CS.SALDOCIERRE as CANTIDAD, " & _
              " isnull(CS.CANTIDADPURGA, 0) as PURGA, CCI.NUMCIERRE " & _
              " from CAJACIERREMEDIDOR CCI " & _
              " inner join CAJASALDOMEDIDOR CS on CCI.NUMCIERRE = CS.NUMCIERRE " & _
              " inner join MONEDA M on CS.CODMONEDA = M.CODMONEDA " & _
              " inner join MEDIDORES ME on ME.CODMEDIDOR = CS.CODMEDIDOR " & _
              " where CCI.NUMCAJA = " & (numcaja) & _
              "  and CCI.CODEMPRESA = " & (codigo_empresa) & _
              " and CCI.CODTURNO = " & (codturno) & _
              "  and CCI.FECCIERRE = cast(@FECHACIERRE as datetime) "
        Try
            cnn = New SqlClient.SqlConnection()
            cnn = ser.Abrir()
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@FECHACIERRE", Fecha_cierre)
            ' The reader is returned open and the caller closes it, which closes the connection
            ' too. After an error the result is Nothing.
            Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            MsgBox(ex.ToString)
            ser.Cerrar(cnn)
        Finally
        End Try
    End Function

End Class
