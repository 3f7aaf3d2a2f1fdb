Imports System
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Globalization
Imports SentAuditoria.Auditoria
Imports Funcion.Funcion
Imports BD.ABD
Public Class AperturaCaja
    Dim ser As New BD.ABD
    Dim max As New Funcion.Funcion
    Dim sentFuncion As New Funcion.Funcion
    Dim auditoria As New SentAuditoria.Auditoria

    Private sql As String
    Private myTrans As SqlTransaction
    Private cmd As SqlCommand

    'objeto dataset
    Private ds As DataSet

    'Objeto DataReader
    Private dr As SqlDataReader

    'Objeto DataAdapter
    Private da As SqlDataAdapter

    'Objeto de conexión
    Private cnn As SqlConnection

    Dim strFecha As String
    Dim formato As New CultureInfo("es-PY", True)

    Dim fecha As Date
    Dim b As Date
    Dim cotizacion1 As String
    Dim cotizacion2 As String
    Dim importe As String
    Dim moneda As String
    Dim i As Integer

    ''' <summary>
    ''' Opens one register for one shift as a single transaction. It takes the next opening number
    ''' from the DETPC counter and inserts the CAJAAPERTURA header. It adds one CAJASALDOAPERTURA
    ''' row per dtSaldo row, moves the counter forward and writes the audit entry, all through the
    ''' same command and transaction. On success it commits and returns True. On any error it rolls
    ''' back and returns 0, which Visual Basic converts to False.
    ''' </summary>
    Public Function RealizarApertura(ByVal numCaja As Long, _
        ByVal codCobrador As Long, _
        ByVal codUsuario As Long, _
        ByVal codEmpresa As Long, ByVal fechaApertura As String, ByVal dtSaldo As DataTable, ByVal codsucursal As Long, ByVal codTurno As Long) As Boolean

        Dim cmd As New SqlCommand

        cnn = New SqlConnection

        cnn = ser.Abrir()

        Dim NumAperturaMaximo As Long

        ' The transaction is named so that the rollback below can refer to it by the same name.
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "APERTURACaja")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Try
            ' The number is read inside the transaction, with DETPC locked until it ends, so two
            ' registers opening at the same time get different numbers.
            cmd.CommandText = "SELECT ISNULL(D.ULTIMO + 1,1) AS ULTIMO FROM DETPC D WITH (UPDLOCK, HOLDLOCK) " & _
                                                           " WHERE D.CODEMPRESA = " & codEmpresa & " AND D.CODSUCURSAL = " & codsucursal & _
                                                           "  AND D.IP = '001' AND D.CODCOMPROBANTE = " & _
                                                           "(SELECT CODCOMPROBANTE FROM TIPOCOMPROBANTE WHERE NUMTIPOCOMPRO = 'APT') "
            ' ISNULL turns a NULL ULTIMO into 1, so a counter of 41 gives 42. When no DETPC row
            ' matches, ExecuteScalar returns Nothing and CLng gives 0, which the next check turns
            ' into 1.
            NumAperturaMaximo = CLng(cmd.ExecuteScalar())

            If NumAperturaMaximo = 0 Then
                NumAperturaMaximo = 1
            End If

            sql = ""
            ' The header is inserted with FECCIERRE null and the opening date from the
            ' @FECHAAPERTURA parameter. The same batch then sets DETPC.ULTIMO to the number just
            ' used, so the next opening reads that value plus one.
            sql = "DECLARE @ULTIMAFECHA AS DATETIME " & _
                  vbCrLf & "DECLARE @SALDOINICIAL NUMERIC(18,5) " & _
                  vbCrLf & "SET @ULTIMAFECHA = NULL " & _
                  vbCrLf & "IF @ULTIMAFECHA IS NULL " & _
                  vbCrLf & "BEGIN " & _
                  vbCrLf & "DECLARE @MINIMAFECHAINGRESO AS DATETIME " & _
                  vbCrLf & "SET @MINIMAFECHAINGRESO = (SELECT MIN(FECINGRESO) FECHA " & _
                  " FROM CAJAINGRESOS WHERE NUMCAJA = " & numCaja & " AND CODTURNO = " & codTurno & " AND NUMCIERRE IS NULL)" & _
                  vbCrLf & "SET @ULTIMAFECHA = (CASE " & _
                  " WHEN @MINIMAFECHAINGRESO IS NOT NULL THEN @MINIMAFECHAINGRESO " & _
                  " ELSE @FECHAAPERTURA END) " & _
                  vbCrLf & "END " & _
                  vbCrLf & "INSERT INTO CAJAAPERTURA (NUMAPERTURA, NUMCAJA, CODUSUARIO, CODEMPRESA, CODCOBRADOR, FECAPERTURA, FECCIERRE, FECGRA,CODTURNO) " & _
                  vbCrLf & "VALUES (" & NumAperturaMaximo & ", " & numCaja & ", " & codUsuario & ", " & codEmpresa & ", " & codCobrador & ", @FECHAAPERTURA, null, GETDATE(), " & codTurno & ") " & _
                  vbCrLf & "UPDATE DETPC SET ULTIMO =  " & NumAperturaMaximo & " WHERE IP = '001' AND CODEMPRESA = " & codEmpresa & " AND CODSUCURSAL = " & codsucursal & " AND CODCOMPROBANTE = (SELECT CODCOMPROBANTE FROM TIPOCOMPROBANTE WHERE NUMTIPOCOMPRO = 'APT') "

            ' Each balance row appends its own INSERT to the batch. Its parameters carry the row
            ' index as a suffix, as in @IMPORTE0 and @IMPORTE1, so the names stay distinct in one
            ' command. An empty dtSaldo inserts only the header and updates the counter.
            For i = 0 To dtSaldo.Rows.Count - 1
                cotizacion1 = dtSaldo.Rows(i).Item("Cotizacion1")
                ' Amounts arrive in the local format, with dots for thousands and a comma for
                ' decimals. Removing the dots and then swapping the comma turns "1.234.567,50"
                ' into "1234567.50". Reversing these two steps would remove the decimal point as
                ' well.
                cotizacion1 = cotizacion1.Replace(".", "")
                cotizacion1 = cotizacion1.Replace(",", ".")
                cotizacion2 = dtSaldo.Rows(i).Item("Cotizacion2")
                cotizacion2 = cotizacion2.Replace(".", "")
                cotizacion2 = cotizacion2.Replace(",", ".")
                moneda = dtSaldo.Rows(i).Item("CodMoneda")
                importe = dtSaldo.Rows(i).Item("Importe")
                importe = importe.Replace(".", "")
                importe = importe.Replace(",", ".")

                sql = sql & _
                "   INSERT INTO CAJASALDOAPERTURA " & vbCrLf & _
                "   (NUMAPERTURA, CODFORCOBRO, CODMONEDA, COTIZACION1, COTIZACION2, " & vbCrLf & _
                "   SALDOINICIAL, SALDOCIERRE) " & vbCrLf & _
                "   VALUES " & vbCrLf & _
                "   (" & NumAperturaMaximo & ", @CODFORCOBRO" & i & ", @CODMONEDA" & i & ", @COTIZACION1_" & i & ", @COTIZACION2_" & i & ", " & vbCrLf & _
                "   @IMPORTE" & i & ", 0) " & vbCrLf & vbCrLf

                cmd.Parameters.AddWithValue("@CODFORCOBRO" & i, dtSaldo.Rows(i).Item("CodForCobro"))
                cmd.Parameters.AddWithValue("@CODMONEDA" & i, dtSaldo.Rows(i).Item("CodMoneda"))
                cmd.Parameters.AddWithValue("@COTIZACION1_" & i, cotizacion1)
                cmd.Parameters.AddWithValue("@COTIZACION2_" & i, cotizacion2)
                ' The values are passed as strings, and SQL Server converts them to the column
                ' types when the INSERT runs.
                cmd.Parameters.AddWithValue("@IMPORTE" & i, importe)
            Next

            cmd.CommandText = sql
            ' Parameters are matched by name, so adding this one after the loop does not matter. A
            ' Nothing date is sent as an empty string.
            cmd.Parameters.AddWithValue("@FECHAAPERTURA", If(fechaApertura, ""))
            'Ejecuta el comando
            cmd.ExecuteNonQuery()


            ' The currency, rates and amount logged here are the values left by the last loop
            ' iteration, with the row count passed alongside. The cmd handed in carries the open
            ' transaction.
            auditoria.InsertarMovimiento("Apertura de Caja", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", CStr(codsucursal), codEmpresa), _
            "", " Apertura Nro.: " & NumAperturaMaximo, sentFuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", moneda, codEmpresa), _
            cotizacion1, cotizacion2, fechaApertura, "", "", importe, dtSaldo.Rows.Count, _
            1, 0, 0, codUsuario, codEmpresa, cmd)

            'Aceptar los cambios
            myTrans.Commit()
            Return True

        Catch oExcepcion As Exception

            Try

                ' If the rollback itself throws while the transaction still has a connection, the
                ' method returns 0 without showing the message. If the connection is already
                ' Nothing, it falls through to the message box.
                myTrans.Rollback("APERTURACaja")

            Catch ex As Exception
                If (myTrans.Connection Is Nothing) Then

                Else
                    Return 0
                End If
            End Try

            MsgBox(oExcepcion.Message)
            Return 0

        Finally
            ' This runs on every path, including after the Return statements above, so the
            ' connection from ser.Abrir is always passed back to ser.Cerrar.
            ser.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when an opening exists for the register, shift and company and the given date
    ''' compares to their latest FECAPERTURA under the operator in forma. That operator is placed
    ''' straight into the SQL, for example "&lt;" or "&lt;=". With no openings MAX is NULL, the
    ''' comparison is unknown, and the result is False. Errors are shown and return False.
    ''' </summary>
    Public Function VerificarApertura(ByVal numCaja As Long, ByVal codEmpresa As Long, ByVal fechaApertura As String, ByVal forma As String, ByVal CodTurno As Long) As Boolean

        Dim dr As SqlDataReader
        Dim cmd As New SqlCommand

        sql = ""

        ' The condition does not depend on row C. If the comparison holds, every opening of that
        ' register and shift is returned, and HasRows only needs one of them.
        sql = "SELECT C.NUMAPERTURA FROM CAJAAPERTURA C WHERE C.NUMCAJA = " & numCaja & " AND C.CODTURNO = " & CodTurno _
        & " AND C.CODEMPRESA = " & codEmpresa _
        & " AND ( CAST(@FECHAAPERTURA AS DATETIME) " & forma & _
        " (SELECT MAX(CC.FECAPERTURA) FROM CAJAAPERTURA CC  WHERE CC.NUMCAJA = " & numCaja & " AND CC.CODTURNO = " & CodTurno & " AND CC.CODEMPRESA = " & codEmpresa & " )) "

        Try
            cnn = New SqlConnection

            cnn = ser.Abrir()

            cmd.Connection = cnn
            cmd.CommandText = sql
            ' The string is converted to DATETIME by SQL Server under the session's date format
            ' settings, so the caller's format must match those settings.
            cmd.Parameters.AddWithValue("@FECHAAPERTURA", If(fechaApertura, ""))

            dr = cmd.ExecuteReader()

            If dr.HasRows Then


                Return True
            Else


                Return False

            End If

        Catch oExcepcion As Exception
            MsgBox(oExcepcion.ToString)
            Return False

        Finally
            ' dr stays Nothing when the failure happens before ExecuteReader, so it is checked
            ' before Close.
            If dr IsNot Nothing Then
                dr.Close()
            End If
            ser.Cerrar(cnn)
        End Try

    End Function
    ''' <summary>
    ''' The date must equal FECAPERTURA exactly, including any time part, for the method to return
    ''' True. Errors are shown and return False.
    ''' </summary>
    Public Function VerificarAperturaFecha(ByVal numCaja As Long, ByVal codEmpresa As Long, ByVal fechaAPERTURA As String, ByVal forma As String, ByVal CodTurno As Long) As Boolean

        Dim dr As SqlDataReader
        Dim cmd As New SqlCommand

        sql = ""

        sql = "SELECT C.NUMAPERTURA FROM CAJAAPERTURA C WHERE C.NUMCAJA = " & numCaja & " AND C.CODTURNO = " & CodTurno _
              & " AND C.CODEMPRESA = " & codEmpresa _
              & " AND C.FECAPERTURA = CAST(@FECHAAPERTURA AS DATETIME) "

        Try
            cnn = New SqlConnection

            cnn = ser.Abrir()

            cmd.Connection = cnn

            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@FECHAAPERTURA", If(fechaAPERTURA, ""))

            dr = cmd.ExecuteReader()

            If dr.HasRows Then

                Return True
            Else

                Return False

            End If

        Catch oExcepcion As Exception
            MsgBox(oExcepcion.ToString)
            Return False

        Finally
            If dr IsNot Nothing Then
                dr.Close()
            End If
            ser.Cerrar(cnn)
        End Try

    End Function
    ''' <summary>
    ''' Lists each currency of the company with its most recent rate. Only currencies that have at
    ''' least one COTIZACION row appear. A missing factor becomes 0 and the date is returned as
    ''' dd/mm/yyyy text. On error a message is shown and the function returns Nothing.
    ''' </summary>
    Public Function RecorrerCotizacion(ByVal codigo_empresa As Integer) As SqlDataReader

        Dim cmd As New SqlCommand

        sql = ""

        sql = "SELECT RTRIM(M.DESMONEDA) AS DESMONEDA, ISNULL(C.FACTORCOBRO, 0) AS FACTORCOBRO, " & _
                "ISNULL(C.FACTORVENTA, 0) AS FACTORVENTA, ISNULL(CONVERT(VARCHAR(10), C.FECHAMOVIMIENTO, 103), '') " & _
                "AS FECHA FROM MONEDA M, COTIZACION C WHERE(M.CODMONEDA = C.CODMONEDA) AND M.CODEMPRESA = " & codigo_empresa & " AND C.FECHAMOVIMIENTO = " & _
                "(SELECT MAX(CO.FECHAMOVIMIENTO) FROM COTIZACION CO WHERE CO.CODMONEDA = M.CODMONEDA)"

        Try
            cnn = New SqlConnection

            cnn = ser.Abrir()

            cmd.Connection = cnn

            cmd.CommandText = sql

            ' With CloseConnection, closing the returned reader also closes the connection, so the
            ' caller must close the reader.
            Return cmd.ExecuteReader(CommandBehavior.CloseConnection)

        Catch oExcepcion As Exception
            MsgBox(oExcepcion.ToString)


        Finally
        End Try

    End Function
    ''' <summary>
    ''' Deletes the opening found by date, register, company and shift inside a named transaction,
    ''' then writes an audit entry through the same command. The return value and error handling
    ''' follow RealizarApertura.
    ''' </summary>
    Public Function EliminarApertura(ByVal numCaja As Long, fecha As String, _
    ByVal codSucursal As Long, ByVal codUsuario As Long, _
        ByVal codEmpresa As Long, ByVal codturno As Long, ByVal numcierre As Long) As Boolean

        Dim cmd As New SqlCommand

        cnn = New SqlConnection

        cnn = ser.Abrir()

        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarAperturaCaja")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Try
            sql = ""
            ' The lookup must find at most one opening, because a second match makes the SET
            ' subquery fail and the whole delete rolls back. With no match @NUMAPERTURA is NULL,
            ' the comparisons match nothing, and the method still audits and returns True. Incomes
            ' and expenses are detached before the balance rows and the header are removed.
            sql = "DECLARE @NUMAPERTURA NUMERIC(9) " & _
                  "SET @NUMAPERTURA = (SELECT NUMAPERTURA FROM CAJAAPERTURA WHERE FECAPERTURA = CAST(@FECHA AS DATETIME) AND NUMCAJA = " & numCaja & " AND CODEMPRESA = " & codEmpresa & " AND CODTURNO = " & codturno & ") " & _
                  "UPDATE CAJAEGRESOS SET NUMAPERTURA = NULL WHERE NUMAPERTURA = @NUMAPERTURA " & _
                  "UPDATE CAJAINGRESOS SET NUMAPERTURA = NULL WHERE NUMAPERTURA = @NUMAPERTURA " & _
                  "DELETE FROM CAJASALDOAPERTURA WHERE NUMAPERTURA = @NUMAPERTURA " & _
                  "DELETE FROM CAJAAPERTURA WHERE NUMAPERTURA = @NUMAPERTURA "
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@FECHA", If(fecha, ""))
            'Ejecuta el comando
            cmd.ExecuteNonQuery()

            auditoria.InsertarMovimiento("APERTURA de Caja", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", CStr(codSucursal), codEmpresa), _
            "", "", "", "", "", fecha, fecha, "Eliminacion de APERTURA de Caja", importe, "", 0, 0, 1, codUsuario, codEmpresa, cmd)

            'Aceptar los cambios
            myTrans.Commit()
            Return True

        Catch oExcepcion As Exception

            Try
                myTrans.Rollback("EliminarAperturaCaja")
            Catch ex As Exception
                If (myTrans.Connection Is Nothing) Then
                Else
                    Return 0
                End If
            End Try

            MsgBox(oExcepcion.Message)
            Return 0

        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' Returns the saved opening balance lines for one register, shift and exact opening date. Each
    ''' line carries its payment form, currency, rates and starting amount. The reader closes the
    ''' connection when the caller closes it.
    ''' </summary>
    Public Function DsRecorrerFormasCobroApertura(ByVal numcaja As Long, ByVal codigo_empresa As Long _
                                                        , ByVal Fecha_APERTURA As String, ByVal codturno As Long) As SqlDataReader

        Dim cmd As New SqlCommand

        sql = ""
        sql = "SELECT CS.CODFORCOBRO, RTRIM(TF.DESFORCOBRO) AS FORCOBRO, CS.CODMONEDA, " & _
                "RTRIM(M.NUMMONEDA) AS MONEDA, CS.COTIZACION1, CS.COTIZACION2, CS.SALDOINICIAL" & _
              " AS IMPORTE, CCI.NUMAPERTURA " & _
              "FROM CAJAAPERTURA CCI " & _
              "INNER JOIN CAJASALDOAPERTURA CS ON CCI.NUMAPERTURA = CS.NUMAPERTURA " & _
              "INNER JOIN MONEDA M ON CS.CODMONEDA = M.CODMONEDA " & _
              "INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = CS.CODFORCOBRO " & _
              "WHERE CCI.NUMCAJA = " & numcaja & " AND CCI.CODEMPRESA = " & codigo_empresa & " AND CCI.CODTURNO = " & codturno & " AND CCI.FECAPERTURA = CAST(@FECHAAPERTURA AS DATETIME) "

        Try
            cnn = New SqlConnection

            cnn = ser.Abrir()

            cmd.Connection = cnn

            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@FECHAAPERTURA", If(Fecha_APERTURA, ""))

            Return cmd.ExecuteReader(CommandBehavior.CloseConnection)

        Catch oExcepcion As Exception
            MsgBox(oExcepcion.ToString)
            ' On failure the connection is closed here, because no reader exists to close it, and
            ' the function returns Nothing.
            ser.Cerrar(cnn)

        Finally
        End Try

    End Function
End Class
