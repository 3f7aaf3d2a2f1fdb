' Records the cash collected at a till for invoices, deletes such a collection, and reads its
' parts back for display. Insertar writes one CAJAINGRESOS header and then its child rows under
' the header's code, all in one SQL transaction, followed by an audit entry through the same
' command. The child rows are the invoices paid, the payment lines, and the cheque, card or
' credit-note details that point back to a payment line. Eliminar removes the children before the
' header in one transaction. The DsRecorrer* and RecorrerCotizacion methods return either a
' DataSet filled after the connection closes, or a reader that is still open. The fields sql, cnn,
' da, ds, myTrans and the str* buffers belong to the instance, so each call replaces whatever the
' previous call left in them.
Imports System.Data.SqlClient

Public Class CobroFacturas

    ''' <summary>
    ''' Supplies connections: Abrir returns one that is already usable for BeginTransaction, and
    ''' Cerrar is handed the same connection to close.
    ''' </summary>
    Dim ser As New BD.ABD
    ''' <summary>
    ''' Receives the transaction's own command in Insertar, so the audit call happens before the
    ''' commit and inside the same error handling.
    ''' </summary>
    Dim auditoria As New SentAuditoria.Auditoria
    Dim funcion As New Funcion.Funcion
    ''' <summary>
    ''' Both helpers are the same type: funcion serves the Validar_Tabla lookup and max serves the
    ''' Descripcion_Tabla lookups for the audit text.
    ''' </summary>
    Dim max As New Funcion.Funcion
    Dim sql As String
    Dim myTrans As SqlTransaction
    Dim cmd As SqlCommand
    Dim ds As DataSet
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Dim cnn As SqlConnection

    Dim strFecha As String
    Private formato As New System.Globalization.CultureInfo("es-PY", True)
    Dim fecha, b As DateTime
    ''' <summary>
    ''' Scratch buffers for one payment line's rates and amount after reformatting, which are
    ''' rewritten on every loop pass in Insertar.
    ''' </summary>
    Dim strCotizacion1, strCotizacion2, strImporte As String


    ''' <summary>
    ''' Header values arrive as display strings and go to SQL as parameters. Each DataTable row
    ''' becomes one child insert. dtFormaCobro needs a primary key on Linea, because the cheque,
    ''' card and credit-note rows find their payment line through Rows.Find. The function returns
    ''' True only after the commit and False after a rollback.
    ''' </summary>
    Public Function Insertar(ByVal fechaIngreso As String, ByVal codMoneda As Long, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal vuelto As String, ByRef dtFacturasCobradas As DataTable, ByRef dtFormaCobro As DataTable, ByRef dtCheque As DataTable, ByVal dtTarjeta As DataTable, ByVal dtNotaCredito As DataTable, ByVal numCaja As Long, ByVal codSucursal As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal codTurno As Long) As Boolean
        Dim cmd As New SqlCommand
        cnn = New SqlConnection
        Dim fila As DataRow
        Dim llave As Integer
        Dim linea As Integer
        cnn = ser.Abrir()
        Dim codIngreso, codComprobante As Long
        ' The transaction name is passed again to Rollback in the Catch, and every command below
        ' runs on cmd, which is bound to this transaction.
        myTrans = cnn.BeginTransaction(Data.IsolationLevel.ReadCommitted, "InsertarIngreso")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Try
            ' The new CODINGRESO is read inside the transaction, with the table locked until it
            ' ends, so two tills saving at the same time get different codes. Every child row
            ' below reuses this same value.
            cmd.CommandText = "SELECT ISNULL(MAX(CODINGRESO), 0) + 1 FROM CAJAINGRESOS WITH (UPDLOCK, HOLDLOCK)"
            ' On an empty table ISNULL turns the NULL maximum into 0, so the first code is 1. The
            ' scalar is converted to Long implicitly.
            codIngreso = cmd.ExecuteScalar()
            sql = ""
            ' TIPOINGRESO 0 is the value DsRecorrerCodigo later filters on. NUMAPERTURA comes from
            ' the till opening with the same turn, till and date; no match gives NULL, and more
            ' than one match makes SQL Server raise an error, which rolls back the whole save.
            sql = "INSERT INTO CAJAINGRESOS(CODINGRESO, TIPOINGRESO, CODUSUARIO, CODEMPRESA, " & vbNewLine & _
                        "NUMCAJA, CODMONEDA, COTIZACION1, COTIZACION2, VUELTO, FECINGRESO, FECGRA,  " & vbNewLine & _
                        "OBSERVACION, CODTURNO,NUMAPERTURA) " & vbNewLine & _
                  "VALUES(" & codIngreso & ", 0, " & codUsuario & ", " & codEmpresa & ", " & vbNewLine & _
                        numCaja & ", " & codMoneda & ", @cotizacion1, @cotizacion2, @vuelto, " & vbNewLine & _
                        "@fechaIngreso, GETDATE(), '', " & codTurno & _
                        ", ISNULL((SELECT NUMAPERTURA FROM CAJAAPERTURA WHERE CODTURNO = " & codTurno & " AND NUMCAJA = " & numCaja & " AND FECAPERTURA = @fechaIngreso),NULL))"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@cotizacion1", cotizacion1)
            cmd.Parameters.AddWithValue("@cotizacion2", cotizacion2)
            cmd.Parameters.AddWithValue("@vuelto", vuelto)
            ' The one @fechaIngreso parameter feeds both FECINGRESO and the date match in the
            ' CAJAAPERTURA subquery.
            cmd.Parameters.AddWithValue("@fechaIngreso", fechaIngreso)
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()
            ' Each paid invoice gets one row linking its CodVenta to the new collection code.
            For llave = 0 To dtFacturasCobradas.Rows.Count - 1
                sql = ""
                sql = "INSERT INTO CAJAFACTURASCOBRADAS(CODINGRESO, CODVENTA) VALUES(" & codIngreso & ", @codVenta)"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@codVenta", dtFacturasCobradas.Rows(llave).Item("CodVenta"))
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next
            ' Each payment line's Linea is stored as CODFORMACOBRO, and it is the key that the
            ' cheque, card and credit-note rows below use to point back at that line.
            For llave = 0 To dtFormaCobro.Rows.Count - 1
                strCotizacion1 = dtFormaCobro.Rows(llave).Item("Cotizacion1")
                strCotizacion2 = dtFormaCobro.Rows(llave).Item("Cotizacion2")
                strImporte = dtFormaCobro.Rows(llave).Item("ImporteFormaCobro")
                ' Converts es-PY display numbers to invariant text before SQL Server converts them
                ' to numbers: "1.234.567,50" loses its dots to give "1234567,50", then the comma
                ' becomes a dot to give "1234567.50". Swapping the two steps would be wrong:
                ' "1.234,5" would become "1.234.5" and then "12345".
                strCotizacion1 = strCotizacion1.Replace(".", "")
                strCotizacion1 = strCotizacion1.Replace(",", ".")
                strCotizacion2 = strCotizacion2.Replace(".", "")
                strCotizacion2 = strCotizacion2.Replace(",", ".")
                strImporte = strImporte.Replace(".", "")
                strImporte = strImporte.Replace(",", ".")
                'Formas de Cobro
                sql = ""
                sql = "INSERT INTO CAJAFORMACOBRO(CODFORMACOBRO, CODINGRESO, CODFORCOBRO, CODMONEDA, COTIZACION1, COTIZACION2, IMPORTE) VALUES(@linea, " & codIngreso & ", @codForCobro, @codMonedaForma, @cotizacionForma1, @cotizacionForma2, @importe)"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@linea", dtFormaCobro.Rows(llave).Item("Linea"))
                cmd.Parameters.AddWithValue("@codForCobro", dtFormaCobro.Rows(llave).Item("CodForCobro"))
                cmd.Parameters.AddWithValue("@codMonedaForma", dtFormaCobro.Rows(llave).Item("CodMoneda"))
                cmd.Parameters.AddWithValue("@cotizacionForma1", strCotizacion1)
                cmd.Parameters.AddWithValue("@cotizacionForma2", strCotizacion2)
                cmd.Parameters.AddWithValue("@importe", strImporte)
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next

            ' A cheque row supplies only bank, number, state, due date and drawer. Its amount,
            ' currency and rates are taken from the payment line it points to.
            For llave = 0 To dtCheque.Rows.Count - 1

                linea = dtCheque.Rows(llave).Item("Linea")
                ' Find throws if dtFormaCobro has no primary key, and it returns Nothing if no
                ' line matches. Either way the next statement fails and the Catch rolls everything
                ' back.
                fila = dtFormaCobro.Rows.Find(linea)

                strCotizacion1 = fila.Item("Cotizacion1")
                strCotizacion2 = fila.Item("Cotizacion2")
                strImporte = fila.Item("ImporteFormaCobro")
                strCotizacion1 = strCotizacion1.Replace(".", "")
                strCotizacion1 = strCotizacion1.Replace(",", ".")
                strCotizacion2 = strCotizacion2.Replace(".", "")
                strCotizacion2 = strCotizacion2.Replace(",", ".")
                strImporte = strImporte.Replace(".", "")
                strImporte = strImporte.Replace(",", ".")
                'Cheques
                sql = ""
                ' The cheque's Linea is written literally as CODFORMACOBRO, which ties it to the
                ' CAJAFORMACOBRO row inserted above with the same CODINGRESO.
                sql = "INSERT INTO CAJACHEQUESRECIBIDOS(CODFORMACOBRO, CODINGRESO, CODBANCO, NUMCHEQUE, CODMONEDA, CODSUCURSAL, CODESTADO, CODUSUARIO, CODEMPRESA, FECHAVCTO, IMPORTE, COTIZACION1, COTIZACION2, FECGRA, LIBRADOR) VALUES(" & linea & ", " & codIngreso & ", @codBanco, @numero, @codMonedaForma, " & codSucursal & ", @codEstado, " & codUsuario & ", " & codEmpresa & ", @vencimiento, @importe, @cotizacionForma1, @cotizacionForma2, GETDATE(), @librador)"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@codBanco", dtCheque.Rows(llave).Item("CodBanco"))
                cmd.Parameters.AddWithValue("@codMonedaForma", fila.Item("CodMoneda"))
                cmd.Parameters.AddWithValue("@codEstado", dtCheque.Rows(llave).Item("CodEstado"))
                cmd.Parameters.AddWithValue("@importe", strImporte)
                cmd.Parameters.AddWithValue("@cotizacionForma1", strCotizacion1)
                cmd.Parameters.AddWithValue("@cotizacionForma2", strCotizacion2)
                cmd.Parameters.AddWithValue("@numero", dtCheque.Rows(llave).Item("Numero").ToString())
                ' The due date is sent as the text of the DataRow value, and the server converts
                ' it when storing FECHAVCTO.
                cmd.Parameters.AddWithValue("@vencimiento", dtCheque.Rows(llave).Item("Vencimiento").ToString())
                cmd.Parameters.AddWithValue("@librador", dtCheque.Rows(llave).Item("Librador").ToString())
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next
            ' Card rows follow the same pattern as cheques: the card row gives type and number,
            ' and the matched payment line gives amount, currency and rates. ESTADO is fixed at 0.
            For llave = 0 To dtTarjeta.Rows.Count - 1

                linea = dtTarjeta.Rows(llave).Item("Linea")
                fila = dtFormaCobro.Rows.Find(linea)

                strCotizacion1 = fila.Item("Cotizacion1")
                strCotizacion2 = fila.Item("Cotizacion2")
                strImporte = fila.Item("ImporteFormaCobro")
                strCotizacion1 = strCotizacion1.Replace(".", "")
                strCotizacion1 = strCotizacion1.Replace(",", ".")
                strCotizacion2 = strCotizacion2.Replace(".", "")
                strCotizacion2 = strCotizacion2.Replace(",", ".")
                strImporte = strImporte.Replace(".", "")
                strImporte = strImporte.Replace(",", ".")
                'Tarjetas
                sql = ""
                sql = "INSERT CAJATARJETAS(CODFORMACOBRO, CODINGRESO, CODTARJETA, NUMTARJETA, IMPORTE, ESTADO, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(" & linea & ", " & codIngreso & ", @codTarjeta, @numero, @importe, 0, @codMonedaForma, @cotizacionForma1, @cotizacionForma2)"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@codTarjeta", dtTarjeta.Rows(llave).Item("CodTarjeta"))
                cmd.Parameters.AddWithValue("@importe", strImporte)
                cmd.Parameters.AddWithValue("@codMonedaForma", fila.Item("CodMoneda"))
                cmd.Parameters.AddWithValue("@cotizacionForma1", strCotizacion1)
                cmd.Parameters.AddWithValue("@cotizacionForma2", strCotizacion2)
                cmd.Parameters.AddWithValue("@numero", dtTarjeta.Rows(llave).Item("Numero").ToString())
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next
            'BUSCAR POR SI HUBIESE NOTAS DE CREDITO
            codComprobante = funcion.Validar_Tabla("CODCOMPROBANTE", "TIPOCOMPROBANTE", "NCREDITO", 1, codEmpresa)
            For llave = 0 To dtNotaCredito.Rows.Count - 1
                linea = dtNotaCredito.Rows(llave).Item("Linea")
                fila = dtFormaCobro.Rows.Find(linea)
                ' When the lookup gave 0, the first note's payment-line CODFORCOBRO is used, and
                ' later notes keep it because codComprobante is no longer 0. For example, a lookup
                ' of 0 and a first line with CODFORCOBRO 7 give CODCOMPROBANTE 7 to all notes.
                If codComprobante = 0 Then
                    codComprobante = fila.Item("CODFORCOBRO")
                End If
                strCotizacion1 = fila.Item("Cotizacion1")
                strCotizacion2 = fila.Item("Cotizacion2")
                strImporte = fila.Item("ImporteFormaCobro")
                strCotizacion1 = strCotizacion1.Replace(".", "")
                strCotizacion1 = strCotizacion1.Replace(",", ".")
                strCotizacion2 = strCotizacion2.Replace(".", "")
                strCotizacion2 = strCotizacion2.Replace(",", ".")
                strImporte = strImporte.Replace(".", "")
                strImporte = strImporte.Replace(",", ".")
                'Notas de Credito
                sql = ""
                sql = "INSERT CAJANOTACREDITO(CODFORMACOBRO, CODINGRESO, CODCOMPROBANTE, NUMNOTACREDITO, IMPORTE, ESTADO, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(" & linea & ", " & codIngreso & ", " & codComprobante & ", @numero, @importe, 0, @codMonedaForma, @cotizacionForma1, @cotizacionForma2)"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@importe", strImporte)
                cmd.Parameters.AddWithValue("@codMonedaForma", fila.Item("CodMoneda"))
                cmd.Parameters.AddWithValue("@cotizacionForma1", strCotizacion1)
                cmd.Parameters.AddWithValue("@cotizacionForma2", strCotizacion2)
                cmd.Parameters.AddWithValue("@numero", dtNotaCredito.Rows(llave).Item("Numero").ToString())
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next
            ' Clearing here stops parameters left over from the last child insert from being sent
            ' with the audit call, which reuses cmd.
            cmd.Parameters.Clear()
            ' The audit row receives the branch, till and currency descriptions, the collection
            ' code, both rates, the date twice and the number of invoices paid. Because it runs
            ' before Commit, a failure here also undoes the collection.
            auditoria.InsertarMovimiento("Caja - Cobro Factura Contado", max.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSucursal, codEmpresa), max.Descripcion_Tabla("NUMEROCAJA", "CAJA", "NUMCAJA", numCaja, codEmpresa), codIngreso, max.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codMoneda, codEmpresa), cotizacion1, cotizacion2, fechaIngreso, fechaIngreso, "", "", dtFacturasCobradas.Rows.Count, 1, 0, 0, codUsuario, codEmpresa, cmd)

            ' The commit comes only after every insert and the audit call have succeeded, so a
            ' collection is saved whole or not at all.
            myTrans.Commit()
            Return True

        Catch ex As Exception
            Try ' attempt to rollback transaction
                myTrans.Rollback("InsertarIngreso")
            Catch ex2 As Exception ' catch exceptions for circumstances 
                ' under which the transaction cannot be 
                ' rolled back
                If myTrans.Connection Is Nothing Then
                    ' transaction already rolled back 
                    ' due to connection termination,
                    ' deadlock, etc
                Else
                    Return False
                End If
            End Try
            MsgBox(ex.Message)

            Return False

        Finally
            ' This runs on every exit, including after Return True, so the connection from Abrir
            ' is always handed back to Cerrar.
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Deletes one collection inside a named transaction. A code with no rows deletes nothing and
    ''' still returns True.
    ''' </summary>
    Public Function Eliminar(ByVal codIngreso As Long) As Boolean
        Dim cmd As New SqlCommand
        cnn = New SqlConnection
        cnn = ser.Abrir()
        myTrans = cnn.BeginTransaction(Data.IsolationLevel.ReadCommitted, "EliminarIngreso")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Try
            sql = ""

            'Eliminando Cheques
            sql = "DELETE FROM CAJACHEQUESRECIBIDOS WHERE CODINGRESO = " & codIngreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            'Eliminando Notas de Credito
            sql = ""
            sql = "DELETE FROM CAJANOTACREDITO WHERE CODINGRESO = " & codIngreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            'Eliminando Tajetas de Credito
            sql = ""
            sql = "DELETE FROM CAJATARJETAS WHERE CODINGRESO = " & codIngreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            'Eliminando Forma de Pagos
            sql = ""
            sql = "DELETE FROM CAJAFORMACOBRO WHERE CODINGRESO = " & codIngreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            'Eliminando Facturas Cobradas
            sql = ""
            sql = "DELETE FROM CAJAFACTURASCOBRADAS WHERE CODINGRESO = " & codIngreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            'Eliminando los Ingresos
            sql = ""
            sql = "DELETE FROM CAJAINGRESOS WHERE CODINGRESO = " & codIngreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' All six deletes commit together. Any failure undoes them all in the Catch, which
            ' works like the one in Insertar.
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try ' attempt to rollback transaction
                myTrans.Rollback("EliminarIngreso")

            Catch ex2 As Exception ' catch exceptions for circumstances 
                ' under which the transaction cannot be 
                ' rolled back
                If myTrans.Connection Is Nothing Then
                    ' transaction already rolled back 
                    ' due to connection termination,
                    ' deadlock, etc
                Else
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
    ''' Lists the codes of collections with TIPOINGRESO 0 for one company, till and turn. The result
    ''' is a DataSet with one table and one column, returned after the connection is closed.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal numcaja As Long, ByVal codEmpresa As Long, ByVal codTurno As Long) As DataSet

        cnn = New SqlConnection
        cnn = ser.Abrir()
        da = New SqlDataAdapter
        sql = ""
        sql = "SELECT CODINGRESO AS CODINGRESO FROM CAJAINGRESOS WHERE CODEMPRESA = " & codEmpresa & " AND NUMCAJA = " & numcaja & " " & _
        " AND TIPOINGRESO = 0 AND CODTURNO = " & codTurno
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        ser.Cerrar(cnn)
        Return (ds)

    End Function
    ''' <summary>
    ''' Reads a collection's currency, rates and date. The date is formatted with style 103 as
    ''' dd/mm/yyyy, and NULL rates come back as 0. The inner join returns no row if the currency
    ''' code has no MONEDA row.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal CodigoIngreso As Long, ByVal codEmpresa As Long) As DataSet
        cnn = New SqlConnection
        cnn = ser.Abrir()
        da = New SqlDataAdapter
        sql = ""
        sql = "SELECT I.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
        "ISNULL(I.COTIZACION1, 0) AS COTIZACION1, ISNULL(I.COTIZACION2, 0) AS COTIZACION2, " & _
         "CONVERT(VARCHAR(10), I.FECINGRESO, 103) AS FECHAINGRESO " & _
        "FROM CAJAINGRESOS I INNER JOIN MONEDA M ON I.CODMONEDA = M.CODMONEDA " & _
        "WHERE I.CODINGRESO = " & CodigoIngreso & " AND I.CODEMPRESA = " & codEmpresa & ""
        ' On an error the message is shown and the function still returns the ds field.
        Try
            da = New SqlDataAdapter(sql, cnn)
            ds = New DataSet
            da.Fill(ds)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (ds)
    End Function
    ''' <summary>
    ''' Lists the invoices paid by a collection with their client, currency, voucher type and
    ''' totals. Because of the inner joins, an invoice missing any of those related rows is left
    ''' out.
    ''' </summary>
    Public Function DsRecorrerFacturasCobradas(ByVal CodigoIngreso As Long) As SqlDataReader
        Dim cmd As New SqlCommand

        sql = ""
        ' The CLIENTE value is "APELLIDO, NOMBRE". With SQL Server's default null handling, a NULL
        ' in either part makes the whole value NULL.
        sql = "SELECT FC.CODVENTA AS CODVENTA, V.CODCOMPROBANTE AS CODCOMPROBANTE, " & _
        "RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, RTRIM(V.NUMVENTA) AS NUMVENTA, " & _
        "V.CODCLIENTE AS CODCLIENTE, (RTRIM(CL.APELLIDO) + ', ' + RTRIM(CL.NOMBRE)) AS CLIENTE, " & _
        "RTRIM(M.NUMMONEDA) AS MONEDA, V.COTIZACION1 AS COTIZACION1, V.COTIZACION2 AS COTIZACION2, " & _
        "V.TOTALEXENTA AS TOTALEXENTA, V.TOTALGRAVADA AS TOTALGRAVADA, V.TOTALIVA AS TOTALIVA, " & _
        "V.TOTALDESCUENTO AS TOTALDESCUENTO " & _
        "FROM CAJAFACTURASCOBRADAS FC INNER JOIN VENTAS V ON FC.CODVENTA = V.CODVENTA " & _
        "INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA " & _
        "INNER JOIN CLIENTES CL ON V.CODCLIENTE = CL.CODCLIENTE " & _
        "INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
        "WHERE FC.CODINGRESO = " & CodigoIngreso & ""
        Try
            cnn = New SqlConnection
            cnn = ser.Abrir()
            cmd.Connection = cnn
            cmd.CommandText = sql
            ' The reader is returned still open on its connection. The caller must close it, which
            ' closes the connection too. On an error the message is shown and the function returns
            ' Nothing.
            Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Payment lines come back ordered by CODFORMACOBRO, the Linea written by Insertar. The cheque,
    ''' card and note readers use the same order, so a caller can match them line by line.
    ''' </summary>
    Public Function DsRecorrerFormasCobro(ByVal CodigoIngreso As Long) As SqlDataReader
        Dim cmd As New SqlCommand
        sql = ""
        sql = "SELECT FC.CODFORMACOBRO AS CODFORMACOBRO, FC.CODFORCOBRO AS CODFORCOBRO, " & _
        "RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO, FC.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS MONEDA, " & _
        "FC.IMPORTE AS IMPORTEFORMACOBRO, COTIZACION1 AS COTIZACION1, COTIZACION2 AS COTIZACION2 " & _
        "FROM CAJAFORMACOBRO FC INNER JOIN TIPOFORMACOBRO TF ON FC.CODFORCOBRO = TF.CODFORCOBRO " & _
        "INNER JOIN MONEDA M ON FC.CODMONEDA = M.CODMONEDA " & _
        "WHERE FC.CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cnn = New SqlConnection
            cnn = ser.Abrir()
            cmd.Connection = cnn
            cmd.CommandText = sql
            Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Reads the cheque details of a collection, with the bank code and name from BANCO and the due
    ''' date as dd/mm/yyyy. The inner join leaves out any cheque whose bank has no BANCO row.
    ''' </summary>
    Public Function DsRecorrerCheque(ByVal CodigoIngreso As Long) As SqlDataReader
        Dim cmd As New SqlCommand
        sql = ""
        sql = "SELECT C.CODFORMACOBRO AS CODFORMACOBRO, C.CODBANCO AS CODBANCO, RTRIM(B.NUMBANCO) AS NUMBANCO, " & _
        "RTRIM(B.DESBANCO)AS DESBANCO, RTRIM(C.NUMCHEQUE) AS NUMCHEQUE, C.CODESTADO AS CODESTADO, " & _
        "RTRIM(C.LIBRADOR) AS LIBRADOR," & _
        "CONVERT(VARCHAR(10), C.FECHAVCTO, 103) AS VENCIMIENTO " & _
        "FROM CAJACHEQUESRECIBIDOS C INNER JOIN BANCO B ON C.CODBANCO = B.CODBANCO " & _
        "WHERE C.CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cnn = New SqlConnection
            cnn = ser.Abrir()
            cmd.Connection = cnn
            cmd.CommandText = sql
            Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Reads the card type and number of each card payment. The amounts are not repeated here
    ''' because they live on the matching payment line.
    ''' </summary>
    Public Function DsRecorrerTarjeta(ByVal CodigoIngreso As Long) As SqlDataReader
        Dim cmd As New SqlCommand
        sql = ""
        sql = "SELECT CT.CODFORMACOBRO AS CODFORMACOBRO, CT.CODTARJETA AS CODTARJETA, " & _
        "RTRIM(T.DESTARJETA) AS DESTARJETA, RTRIM(CT.NUMTARJETA) AS NUMTARJETA " & _
        "FROM CAJATARJETAS CT INNER JOIN TIPOTARJETA T ON CT.CODTARJETA = T.CODTARJETA " & _
        "WHERE CT.CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cnn = New SqlConnection
            cnn = ser.Abrir()
            cmd.Connection = cnn
            cmd.CommandText = sql
            Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Only the line key and the note number are read back. The CODCOMPROBANTE that Insertar chose
    ''' for each note is not part of this result.
    ''' </summary>
    Public Function DsRecorrerNotaCredito(ByVal CodigoIngreso As Long) As SqlDataReader
        Dim cmd As New SqlCommand
        sql = ""
        sql = "SELECT NC.CODFORMACOBRO, NC.NUMNOTACREDITO FROM CAJANOTACREDITO NC WHERE CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cnn = New SqlConnection
            cnn = ser.Abrir()
            cmd.Connection = cnn
            cmd.CommandText = sql
            Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' For each currency of the company, returns the row with its latest FECHAMOVIMIENTO.
    ''' Currencies with no COTIZACION row do not appear, and two rows on the same latest date both
    ''' appear. Like the other readers, it returns an open reader, which closes its connection
    ''' when closed, or Nothing.
    ''' </summary>
    Public Function RecorrerCotizacion(ByVal codigo_empresa As Integer) As SqlDataReader
        Dim cmd As New SqlCommand
        sql = ""
        ' The comma join with the WHERE condition works as an inner join. The FECHAMOVIMIENTO
        ' subquery picks the latest date across all COTIZACION rows of that currency, and FECHA is
        ' formatted as dd/mm/yyyy.
        sql = "SELECT RTRIM(M.DESMONEDA) AS DESMONEDA, ISNULL(C.FACTORCOBRO, 0) AS FACTORCOBRO, " & _
        "ISNULL(C.FACTORVENTA, 0) AS FACTORVENTA, ISNULL(CONVERT(VARCHAR(10), C.FECHAMOVIMIENTO, 103), '') AS FECHA " & _
        "FROM MONEDA M, COTIZACION C " & _
        "WHERE(M.CODMONEDA = C.CODMONEDA) AND M.CODEMPRESA = " & codigo_empresa & " AND C.FECHAMOVIMIENTO = " & _
        "(SELECT MAX(CO.FECHAMOVIMIENTO) FROM COTIZACION CO WHERE CO.CODMONEDA = M.CODMONEDA)"
        Try
            cnn = New SqlConnection
            cnn = ser.Abrir()
            cmd.Connection = cnn
            cmd.CommandText = sql
            Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
        End Try
    End Function
End Class
