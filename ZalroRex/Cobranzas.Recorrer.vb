' Deletes one receipt application and restores the balances it had consumed, then supplies lookups
' for browsing collections: matching collection codes, one aggregated summary row per collection,
' and an unaggregated payment-form detail. The delete copies the application rows into a
' DataTable, closes the reader, restores installment or promissory-note balances, deletes the
' application and its affected-invoice rows, and adds the amounts back to each collection's
' SALDORECIBO, all in one transaction. cnn, cmd, sql, dr, da, ds and myTrans are not declared in
' these methods, so each call reuses them. A second call replaces what the first left there,
' including the open reader returned by Cobranzas_FormaCobro.
Imports System.Data.SqlClient

Partial Public Class Cobranzas

#Region "Declaracion de variables"
#End Region

#Region "INICIO DE USUARIO"

#Region "Eliminar, Metodo"
    '***********************************************************************
    '***  Se Elimina una aplicacion de recibo y se restituyen los saldos ***
    '***********************************************************************
    Public Function EliminarAplicacionRecibo(ByVal valor_de_la_clave_primaria As String, ByVal DetFactura As DataTable, ByVal CodEmpresa As Long) As Boolean
        ' Two sources drive the work: DetFactura supplies the installment or note rows and amounts
        ' to restore, and APLICACIONRECIBO supplies the affected-invoice rows and the amounts to
        ' return to each collection. Returns True after a commit, or False after a rollback and a
        ' message box.
        Dim codAplica As Integer
        cnn = New SqlConnection
        Dim csc As New BD.ABD
        ' Opening the connection and starting the transaction happen before the Try, so a failure
        ' here reaches the caller as an exception, with no message box and no False result.
        cnn = csc.Abrir
        Dim cmd As SqlCommand
        cmd = cnn.CreateCommand
        ' The transaction is named so that the Rollback in the Catch can refer to it by the same
        ' name. Every command below runs on it, so all changes commit or roll back together.
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "CobranzasEliminar")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Try
            Dim CodAplicada As Long
            'Buscamos el codigo para eliminar la cobranza
            CodAplicada = DetFactura.Rows(0)("CodAplicada")
            sql = ""
            sql = "select * from APLICACIONRECIBO where CODAPLICACION = @CODAPLICACION"
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.Add(New SqlParameter("@CODAPLICACION", CodAplicada))
            ' The application rows are copied into DetAplicada instead of being processed while
            ' the reader is open. The reader must be closed before the same connection can run the
            ' updates, and the rows are deleted before they are used.
            dr = cmd.ExecuteReader
            Dim DetAplicada As New DataTable("DetAplicada")
            Dim CodAfectada, TipoAfectado As Long
            Dim ImporteMonedaCobro As Decimal
            Dim Columna1 As New DataColumn("CodAplicacion", GetType(System.Int64))
            Dim Columna2 As New DataColumn("CodAfectada", GetType(System.Int64))
            Dim Columna3 As New DataColumn("Codcobranza", GetType(System.Int64))
            Dim Columna4 As New DataColumn("CodMoneda", GetType(System.Int64))
            Dim Columna5 As New DataColumn("CodForcobro", GetType(System.Int64))
            Dim Columna6 As New DataColumn("TipoAfectado", GetType(System.Int64))
            Dim Columna7 As New DataColumn("Codventa", GetType(System.Int64))
            Dim Columna8 As New DataColumn("Numcuota", GetType(System.Int64))
            Dim Columna9 As New DataColumn("ImporteMonedaCobro", GetType(System.Decimal))
            DetAplicada.Columns.Add(Columna1)
            DetAplicada.Columns.Add(Columna2)
            DetAplicada.Columns.Add(Columna3)
            DetAplicada.Columns.Add(Columna4)
            DetAplicada.Columns.Add(Columna5)
            DetAplicada.Columns.Add(Columna6)
            DetAplicada.Columns.Add(Columna7)
            DetAplicada.Columns.Add(Columna8)
            DetAplicada.Columns.Add(Columna9)
            Dim i As Integer
            Dim FilaD As DataRow
            Dim j As Integer
            While dr.Read
                ' i is the new row count, so Rows(i - 1) is the row just added. Column lookups
                ' ignore case, so "CodAPLICACION" finds the CodAplicacion column. The database
                ' columns CodNumcuota and ImpMonCobro land in Numcuota and ImporteMonedaCobro.
                i = DetAplicada.Rows.Count + 1
                FilaD = DetAplicada.NewRow
                DetAplicada.Rows.Add(FilaD)
                DetAplicada.Rows(i - 1)("CodAPLICACION") = dr("CODAPLICACION")
                DetAplicada.Rows(i - 1)("CodAfectada") = dr("Codafectada")
                DetAplicada.Rows(i - 1)("Codcobranza") = dr("Codcobranza")
                DetAplicada.Rows(i - 1)("CodMoneda") = dr("CodMoneda")
                DetAplicada.Rows(i - 1)("CodforCobro") = dr("CodForCobro")
                DetAplicada.Rows(i - 1)("TipoAfectado") = dr("TipoAfectado")
                DetAplicada.Rows(i - 1)("Codventa") = dr("Codventa")
                DetAplicada.Rows(i - 1)("Numcuota") = dr("CodNumcuota")
                DetAplicada.Rows(i - 1)("ImporteMonedaCobro") = dr("ImpMonCobro")
            End While
            ' Closing the reader here frees the connection for the ExecuteNonQuery calls that
            ' follow on the same command.
            dr.Close()
            If DetFactura.Rows.Count > 0 Then
                For j = 0 To DetFactura.Rows.Count - 1
                    ' Importe is the amount added back to the balance of this row's installment or
                    ' note.
                    codAplica = DetFactura.Rows(j)("Codaplica")
                    ImporteMonedaCobro = DetFactura.Rows(j)("Importe")
                    ' Only detail rows belonging to this application are restored. Rows with any
                    ' other Codaplica are skipped silently. codAplica is an Integer, so a Codaplica
                    ' above 2,147,483,647 throws and rolls back.
                    If codAplica = CodAplicada Then
                        ' A CodPagare of 0 restores an invoice installment in FACTURACOBRAR. Any
                        ' other value restores a note installment and the note's total. For
                        ' example, Importe 150 with CodPagare 7 and Cuota 2 adds 150 to
                        ' installment 2 of note 7 and also 150 to SALDOPAGARE of note 7.
                        If DetFactura.Rows(j)("CodPagare") = 0 Then
                            sql = "UPDATE FACTURACOBRAR SET SALDOCUOTA = SALDOCUOTA+ @IMPORTE WHERE CODVENTA = @CODVENTA AND CODNUMEROCUOTA = @CUOTA"
                            cmd.CommandText = sql
                            cmd.Parameters.Clear()
                            cmd.Parameters.Add(New SqlParameter("@IMPORTE", ImporteMonedaCobro))
                            cmd.Parameters.Add(New SqlParameter("@CODVENTA", DetFactura.Rows(j)("Codventa")))
                            cmd.Parameters.Add(New SqlParameter("@CUOTA", DetFactura.Rows(j)("Cuota")))
                            cmd.ExecuteNonQuery()
                        Else
                            sql = ""
                            sql = "UPDATE PAGARECUOTAS SET SALDO = SALDO+ @IMPORTE WHERE CODPAGARE = @CODPAGARE AND NUMEROCUOTA = @CUOTA"
                            cmd.CommandText = sql
                            cmd.Parameters.Clear()
                            cmd.Parameters.Add(New SqlParameter("@IMPORTE", ImporteMonedaCobro))
                            cmd.Parameters.Add(New SqlParameter("@CODPAGARE", DetFactura.Rows(j)("CodPagare")))
                            cmd.Parameters.Add(New SqlParameter("@CUOTA", DetFactura.Rows(j)("Cuota")))
                            cmd.ExecuteNonQuery()
                            sql = ""
                            ' The note header balance rises by the same amount as its installment,
                            ' keeping SALDOPAGARE equal to the change in its installment balances.
                            sql = "UPDATE PAGARE SET SALDOPAGARE = SALDOPAGARE+ @IMPORTE WHERE CODPAGARE = @CODPAGARE"
                            cmd.CommandText = sql
                            cmd.Parameters.Clear()
                            cmd.Parameters.Add(New SqlParameter("@IMPORTE", ImporteMonedaCobro))
                            cmd.Parameters.Add(New SqlParameter("@CODPAGARE", DetFactura.Rows(j)("CodPagare")))
                            cmd.ExecuteNonQuery()
                        End If
                    End If
                Next
            End If
            sql = ""
            ' The application rows are deleted after the balances are restored, but their data is
            ' still needed for the loop below, which is why it was copied into DetAplicada first.
            sql = "DELETE FROM APLICACIONRECIBO WHERE CODAPLICACION = @CODAPLICACION"
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.Add(New SqlParameter("@CODAPLICACION", CodAplicada))
            cmd.ExecuteNonQuery()
            ' Each copied application row removes its affected-invoice record and returns its
            ' amount to the collection's receipt balance. If the application had no rows, nothing
            ' here runs, but the commit still happens.
            If DetAplicada.Rows.Count > 0 Then
                For i = 0 To DetAplicada.Rows.Count - 1
                    CodAfectada = DetAplicada.Rows(i)("Codafectada")
                    TipoAfectado = DetAplicada.Rows(i)("TipoAfectado")
                    ImporteMonedaCobro = DetAplicada.Rows(i)("ImporteMonedaCobro")
                    ' TipoAfectado 0 selects FACTURAAFECTADA, keyed by CODAFECTADA. Any other
                    ' value selects FACTURAAFECTADA2, keyed by CODAFECTADA2.
                    If TipoAfectado = 0 Then
                        sql = ""
                        sql = "DELETE FROM FACTURAAFECTADA WHERE CODAFECTADA = @CODAFECTADA"
                        cmd.CommandText = sql
                        cmd.Parameters.Clear()
                        cmd.Parameters.Add(New SqlParameter("@CODAFECTADA", CodAfectada))
                        cmd.ExecuteNonQuery()
                    Else
                        sql = ""
                        sql = "DELETE FROM FACTURAAFECTADA2 WHERE CODAFECTADA2 = @CODAFECTADA"
                        cmd.CommandText = sql
                        cmd.Parameters.Clear()
                        cmd.Parameters.Add(New SqlParameter("@CODAFECTADA", CodAfectada))
                        cmd.ExecuteNonQuery()
                    End If
                    sql = ""
                    ' The amounts add up per collection. For example, two rows for collection 40
                    ' with 100 and 50 raise its SALDORECIBO by 150, and only for the row belonging
                    ' to CodEmpresa.
                    sql = "UPDATE COBRANZAS SET SALDORECIBO = SALDORECIBO + @IMPORTE WHERE CODCOBRANZA = @CODCOBRANZA AND CODEMPRESA = @CODEMPRESA"
                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.Add(New SqlParameter("@IMPORTE", ImporteMonedaCobro))
                    cmd.Parameters.Add(New SqlParameter("@CODCOBRANZA", DetAplicada.Rows(i)("CodCobranza")))
                    cmd.Parameters.Add(New SqlParameter("@CODEMPRESA", CodEmpresa))
                    cmd.ExecuteNonQuery()
                Next
            End If

            ' The commit is reached only if every update and delete above succeeded. The Finally
            ' still closes the connection after the Return.
            myTrans.Commit()
            Return (True)
        Catch ex As Exception
            Try
                ' The rollback uses the name given when the transaction began. A non-SQL exception
                ' thrown here leaves the Catch without a message box or a False result.
                myTrans.Rollback("CobranzasEliminar")
            Catch ex2 As SqlException
                ' When the rollback fails with a SqlException and the transaction still has a
                ' connection, only the rollback error is shown. Otherwise the original error is
                ' shown below.
                If Not myTrans.Connection Is Nothing Then
                    MsgBox("Error" & ControlChars.CrLf & ex2.Message)
                    Return (False)
                End If
            End Try
            MsgBox("Error" & ControlChars.CrLf & ex.Message)
            Return (False)
        Finally
            ' This runs on success and on failure, after the transaction was committed or rolled
            ' back.
            cnn.Close()
            csc.Cerrar(cnn)
        End Try
    End Function
#End Region


#End Region

#Region "Recorriendo Codigos y Descripciones"

    'Sirve para recorrer los codigos por sentencia
    Public Function DsRecorrerCodigo(ByVal empcodigo As Long, ByVal TIPOCOBRO1 As String, ByVal TIPOCOBRO2 As String) As DataSet
        ' Returns one row per collection code for the company whose TIPCOBRO falls in the
        ' inclusive range, and only for collections that have at least one CAJAFACTURASCREDITO
        ' row.
        Dim ser As New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        da = New SqlDataAdapter

        sql = ""
        ' The join gives one row per CAJAFACTURASCREDITO match. GROUP BY collapses these, so a
        ' collection with three matches still appears once.
        sql = "SELECT C.CODCOBRANZA FROM CAJAFACTURASCREDITO CF, COBRANZAS C WHERE CF.CODCOBRANZA = C.CODCOBRANZA AND C.CODEMPRESA = @CODEMPRESA AND C.TIPCOBRO BETWEEN @TIPOCOBRO1 AND @TIPOCOBRO2 GROUP BY C.CODCOBRANZA"
        da = New SqlDataAdapter(sql, cnn)
        da.SelectCommand.Parameters.Add(New SqlParameter("@CODEMPRESA", empcodigo))
        ' Concatenating "" turns a Nothing argument into an empty string, so the parameter always
        ' carries a string. The BETWEEN compares TIPCOBRO as text against these bounds.
        da.SelectCommand.Parameters.Add(New SqlParameter("@TIPOCOBRO1", TIPOCOBRO1 & ""))
        da.SelectCommand.Parameters.Add(New SqlParameter("@TIPOCOBRO2", TIPOCOBRO2 & ""))
        ds = New DataSet
        da.Fill(ds)
        ' Fill has already copied the rows into ds, so the returned DataSet stays usable after the
        ' connection is released.
        ser.Cerrar(cnn)
        Return (ds)
    End Function
    Public Function DsRecorrerDescripcion(ByVal Codigo_de_Busqueda As Long, ByVal EmpCodigo As Long) As DataSet
        ' Builds one summary row for a single collection code within the company. Several
        ' COBRANZAS rows sharing that code are merged with MAX for shared header values and SUM
        ' for amounts.
        cnn = New SqlConnection
        Dim ser As New BD.ABD
        cnn = ser.Abrir
        sql = " "
        ' Each row's amount is converted by COTIZACION1 to the main currency and then divided by
        ' COTIZACION1MR for the receipt currency. For example, IMPORTECOBRO 100, COTIZACION1 2 and
        ' COTIZACION1MR 4 give 200 and 50. With VUELTOMR 5, IMPORTERECIBONETO1 becomes 50 - 5 =
        ' 45. Lookup names missing from their tables become '', and casts cut names to 40
        ' characters.
        sql = "DECLARE @EMPRE NUMERIC(9) SET @EMPRE = @CODEMPRESA SELECT max(CO.CODCOBRANZA) as CODCOBRANZA, MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, SUM(CO.IMPORTECOBRO*CO.COTIZACION1) AS IMPORTECOBROMONEDAPRINCIPAL, MAX(CO.TOTALDESCUENTO) AS TOTALDESCUENTO,  MAX(CONVERT(VARCHAR(10),CO.FECHACOBRO,103)) AS FECHACOBRO, MAX(CO.CODSUCURSAL) AS CODSUCURSAL,MAX(CO.CODMONEDA) AS CODMONEDA, MAX(CO.CODCLIENTE) AS CODCLIENTE, MAX(CO.CODCOMPROBANTE) AS CODCOMPROBANTE, MAX(CO.CODFORCOBRO) AS CODFORCOBRO, ISNULL(MAX(CO.IMPORTERECIBO),0) AS IMPORTEMONEDARECIBO,ISNULL(MAX(CO.IMPORTERECIBO),0) AS IMPORTERECIBONETO, ISNULL(MAX(CO.SALDORECIBO),0) AS SALDOMONEDARECIBO, MAX(CO.CODCOBRADOR) AS CODCOBRADOR, " & _
              "MAX(CO.CODUSUARIO)AS CODUSUARIO, MAX(CO.CODEMPRESA) AS CODEMPRESA, SUM(CO.SALDOCOBRO) AS SALDOCOBRO, MAX(CO.TIPCOBRO) AS TIPCOBRO, MAX(CO.COTIZACION1) AS COTIZACION1, MAX(CO.COTIZACION2) AS COTIZACION2, MAX(CO.COTIZACION1MR) AS COTIZACION1MR, MAX(CO.COTIZACION2MR) AS COTIZACION2MR, MAX(CO.MONEDARECIBO) AS MONEDARECIBO, SUM(CO.SALDOCOBRO*CO.COTIZACION1) AS SALDOMONEDAPRINCIPAL, " & _
              "ISNULL(SUM(CO.SALDOCOBRO*CO.COTIZACION1/CO.COTIZACION1MR),0) AS SALDORECIBOMR, ISNULL(SUM(CO.IMPORTECOBRO*CO.COTIZACION1/CO.COTIZACION1MR),0) AS IMPORTEMONEDARECIBO1, ISNULL(MAX(CO.VUELTOMR),0) AS VUELTOMONEDARECIBO, ISNULL(MAX(CONVERT(VARCHAR(10),CO.FECHAPROCESO,103)),'') AS FECHAPROCESO, (ISNULL(SUM(CO.IMPORTECOBRO*CO.COTIZACION1/CO.COTIZACION1MR),0)- ISNULL(MAX(CO.VUELTOMR),0)) AS IMPORTERECIBONETO1, " & _
              "(ISNULL(SUM(CO.SALDOCOBRO*CO.COTIZACION1/CO.COTIZACION1MR),0)-ISNULL(MAX(CO.VUELTOMR),0)) AS SALDOMONEDARECIBO1, isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M WHERE MAX(CO.MONEDARECIBO) = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDARECIBO, isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M WHERE MAX(CO.MONEDARECIBO) = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDARECIBO, isnull(rtrim(cast((SELECT RTRIM(C.NUMCLIENTE) AS NUMCLIENTE FROM CLIENTES C WHERE MAX(CO.CODCLIENTE) = C.CODCLIENTE AND C.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCLIENTE, isnull(rtrim(cast((SELECT RTRIM(RTRIM(C.APELLIDO)+', '+ RTRIM(C.NOMBRE)) AS NOMBRECLIENTE FROM CLIENTES C WHERE MAX(CO.CODCLIENTE) = C.CODCLIENTE AND C.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NOMBRECLIENTE," & _
              "isnull(rtrim(cast((SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL FROM SUCURSAL S WHERE MAX(CO.CODSUCURSAL) = S.CODSUCURSAL AND S.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMSUCURSAL, isnull(rtrim(cast((SELECT RTRIM(S.DESSUCURSAL) AS DESSUCURSAL FROM SUCURSAL S WHERE MAX(CO.CODSUCURSAL) = S.CODSUCURSAL AND S.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESSUCURSAL, isnull(rtrim(cast((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO FROM TIPOCOMPROBANTE T WHERE MAX(CO.CODCOMPROBANTE) = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMTIPOCOMPRO, isnull(rtrim(cast((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE T WHERE MAX(CO.CODCOMPROBANTE) = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCOMPROBANTE, " & _
              "isnull(rtrim(cast((SELECT RTRIM(COB.NUMCOBRADOR) AS NUMCOBRADOR FROM COBRADOR COB WHERE MAX(CO.CODCOBRADOR) = COB.CODCOBRADOR AND COB.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCOBRADOR, isnull(rtrim(cast((SELECT RTRIM(COB.DESCOBRADOR) AS DESCOBRADOR FROM COBRADOR COB WHERE MAX(CO.CODCOBRADOR) = COB.CODCOBRADOR AND COB.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCOBRADOR FROM COBRANZAS CO WHERE CO.CODCOBRANZA = @CODCOBRANZA AND CO.CODEMPRESA = @EMPRE GROUP BY CO.CODCOBRANZA"

        da = New SqlDataAdapter
        da = New SqlDataAdapter(sql, cnn)
        ' The query copies @CODEMPRESA into @EMPRE and uses @EMPRE in every lookup subquery and in
        ' the outer filter, so this one parameter scopes them all.
        da.SelectCommand.Parameters.Add(New SqlParameter("@CODEMPRESA", EmpCodigo))
        da.SelectCommand.Parameters.Add(New SqlParameter("@CODCOBRANZA", Codigo_de_Busqueda))
        ds = New DataSet
        ' A COTIZACION1MR of 0 on any row makes the division fail in SQL Server. Fill then throws
        ' to the caller before the connection is closed.
        da.Fill(ds)
        cnn.Close()
        ser.Cerrar(cnn)
        Return (ds)
    End Function
#End Region

#Region "Funcion para recorrer Detalle de Formas de Cobro de la Cobranza"
    Public Function Cobranzas_FormaCobro(ByVal CodCobranza As Long, ByVal CodEmpresa As Long) As Data.SqlClient.SqlDataReader
        ' Returns an open reader with one row per COBRANZAS row for the code and company, not
        ' aggregated, with code and description lookups and any cheque, card and credit-note data
        ' attached.
        cnn = New SqlConnection
        ' The ser used here is not declared in this method, so it must already refer to an opener
        ' before this is called.
        cnn = ser.Abrir
        sql = " "
        ' The three LEFT OUTER JOINs multiply rows. A collection row with two cheques and one card
        ' yields two rows, with the card repeated on both. Missing cheque, card or note data comes
        ' back as '' or 0. DESTARJETA holds the card code as text.
        sql = "DECLARE @EMPRE NUMERIC(9) SET @EMPRE = @CODEMPRESA  SELECT CO.CODCOBRANZA,  RTRIM(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, (CO.IMPORTECOBRO*CO.COTIZACION1) AS IMPORTECOBROMONEDAPRINCIPAL, ISNULL(CO.TOTALDESCUENTO,0) AS TOTALDESCUENTO, CONVERT(VARCHAR(10),CO.FECHACOBRO,103) AS FECHACOBRO, CO.CODSUCURSAL,ISNULL(CO.CODMONEDA,0) AS CODMONEDA, ISNULL(CO.CODCLIENTE,0) AS CODCLIENTE,  ISNULL(IMPORTECOBRO,0) AS IMPORTECOBRO, ISNULL(CO.CODCOMPROBANTE,0) AS CODCOMPROBANTE, ISNULL(CO.CODFORCOBRO,0) AS CODFORCOBRO, ISNULL(CO.CODCOBRADOR,0) AS CODCOBRADOR, ISNULL(CO.CODUSUARIO,0)AS CODUSUARIO, ISNULL(CO.CODEMPRESA,0) AS CODEMPRESA, ISNULL(CO.SALDOCOBRO,0) AS SALDOCOBRO,ISNULL(CO.TIPCOBRO,0) AS TIPCOBRO, ISNULL(CO.COTIZACION1,0) AS COTIZACION1, ISNULL(CO.COTIZACION2,0) AS COTIZACION2, ISNULL(CO.COTIZACION1MR,0) AS COTIZACION1MR, " & _
              "ISNULL(CO.COTIZACION2MR,0) AS COTIZACION2MR,ISNULL(CO.MONEDARECIBO,0) AS MONEDARECIBO, ISNULL(CO.SALDOCOBRO*CO.COTIZACION1,0) AS SALDOMONEDAPRINCIPAL,ISNULL(CO.SALDOCOBRO*CO.COTIZACION1/CO.COTIZACION1MR,0) AS SALDOMONEDARECIBO,ISNULL(CO.IMPORTECOBRO*CO.COTIZACION1/CO.COTIZACION1MR,0) AS IMPORTEMONEDARECIBO,isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M WHERE CO.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDA, isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M WHERE CO.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDA, isnull(rtrim(cast((SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL FROM SUCURSAL S WHERE CO.CODSUCURSAL = S.CODSUCURSAL AND S.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMSUCURSAL, " & _
              "isnull(rtrim(cast((SELECT RTRIM(S.DESSUCURSAL) AS DESSUCURSAL FROM SUCURSAL S WHERE CO.CODSUCURSAL = S.CODSUCURSAL AND S.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESSUCURSAL, isnull(rtrim(cast((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO FROM TIPOCOMPROBANTE T WHERE CO.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMTIPOCOMPRO, isnull(rtrim(cast((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE T WHERE CO.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCOMPROBANTE, isnull(rtrim(cast((SELECT RTRIM(COB.NUMCOBRADOR) AS NUMCOBRADOR FROM COBRADOR COB WHERE CO.CODCOBRADOR = COB.CODCOBRADOR AND COB.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCOBRADOR, isnull(rtrim(cast((SELECT RTRIM(COB.DESCOBRADOR) AS DESCOBRADOR FROM COBRADOR COB WHERE CO.CODCOBRADOR = COB.CODCOBRADOR AND COB.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCOBRADOR, " & _
              "isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDAREC FROM MONEDA M WHERE CO.MONEDARECIBO = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDAREC, isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDAREC FROM MONEDA M WHERE CO.MONEDARECIBO = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDAREC,  " & _
              "isnull(rtrim(cast((SELECT RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO FROM TIPOFORMACOBRO TF WHERE CO.CODFORCOBRO = TF.CODFORCOBRO AND TF.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMFORCOBRO, " & _
              "isnull(rtrim(cast((SELECT RTRIM(TF.DESFORCOBRO) AS DESFORCOBRO FROM TIPOFORMACOBRO TF WHERE CO.CODFORCOBRO = TF.CODFORCOBRO AND TF.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESFORCOBRO, " & _
              "isnull(CR.NUMCHEQUE,'') AS NUMCHEQUE, isnull(convert(varchar(10),CR.FECHAVCTO, 103),'') AS FECHAVCTO, isnull(CR.LIBRADOR,'') AS LIBRADOR, ISNULL(CR.IMPORTE,0) AS IMPORTECHEQUE, " & _
              "/*isnull(rtrim(cast((SELECT RTRIM(TA.NUMTARJETA) AS NUMTARJETA FROM TARJETA TA WHERE CO.CODCOBRANZA = TA.CODCOBRANZA /*AND CR.CODEMPRESA = @EMPRE*/) AS VARCHAR(40))),'') AS NUMTARJETA, isnull(rtrim(cast((SELECT RTRIM(TT.DESTARJETA) AS DESTARJETA FROM TARJETA TA INNER JOIN TIPOTARJETA TT ON TA.CODTARJETA = TT.CODTARJETA WHERE CO.CODCOBRANZA = TA.CODCOBRANZA /*AND CR.CODEMPRESA = @EMPRE*/) AS VARCHAR(40))),'') AS DESTARJETA, */" & _
              "isnull(TA.NUMTARJETA,'') AS NUMTARJETA, isnull(CAST(TA.CODTARJETA AS VARCHAR(20)),'') AS DESTARJETA, ISNULL(TA.IMPORTE,0) AS IMPORTETARJETA, " & _
              "/*isnull(rtrim(cast((SELECT RTRIM(NC.NUMNOTACREDITO) AS NUMNOTACREDITO FROM NOTACREDITO NC WHERE CO.CODCOBRANZA = NC.CODCOBRANZA /*AND CR.CODEMPRESA = @EMPRE*/) AS VARCHAR(40))),'') AS NUMNOTACREDITO,*/ " & _
              "isnull(CAST(NC.NUMNOTACREDITO AS VARCHAR(40)),'') AS NUMNOTACREDITO, isnull(CAST(NC.CODCOMPROBANTE AS VARCHAR(20)),'') AS CODNOTACOMPROBANTE, ISNULL(NC.IMPORTE,0) AS IMPORTENOTA " & _
              "FROM COBRANZAS CO LEFT OUTER JOIN CHEQUERECIBIDO CR ON CR.CODCOBRANZA = CO.CODCOBRANZA LEFT OUTER JOIN TARJETA TA ON TA.CODCOBRANZA = CO.CODCOBRANZA LEFT OUTER JOIN NOTACREDITO NC ON NC.CODCOBRANZA = CO.CODCOBRANZA WHERE CO.CODCOBRANZA = @CODCOBRANZA AND CO.CODEMPRESA = @EMPRE "
        ' cmd is reassigned to a new command bound to the fresh connection, replacing any command
        ' a previous call left there.
        cmd = New SqlCommand(sql, cnn)
        cmd.Parameters.Add(New SqlParameter("@CODEMPRESA", CodEmpresa))
        cmd.Parameters.Add(New SqlParameter("@CODCOBRANZA", CodCobranza))
        ' The reader is returned open. The caller must read it and close it, and the connection
        ' stays open until then; closing the reader closes it.
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Return (dr)
    End Function
#End Region

End Class
