Imports System.Data.SqlClient

Public Class CobranzaCobrador
    Private ser As New BD.ABD
    Private funcion As Funcion.Funcion
    Private auditoria As SentAuditoria.Auditoria
    Private cnn As SqlConnection
    Private cmd As SqlCommand
    Private cmd1 As SqlCommand
    Private ds As DataSet
    Private dr As SqlDataReader
    Private da As SqlDataAdapter
    Private myTrans As SqlTransaction
    Private sql, sql1 As String
    ' Numbers are written as es-PY text (decimal comma, no grouping) whatever the machine's culture.
    Private formato As New Globalization.CultureInfo("es-PY", False)

    ''' <summary>
    ''' Returns a reader that is still open on the connection from ser.Abrir, so the caller must
    ''' read it and close it; closing it closes that connection. On an error the message is shown
    ''' and Nothing is returned.
    ''' </summary>
    Public Function RecorrerCobranzas(ByVal codEmpresa As Long, ByVal fecha As String) As SqlDataReader
        cnn = New SqlClient.SqlConnection
        cmd = New SqlClient.SqlCommand
        cnn = ser.Abrir
        sql = ""
        ' Only collections whose credit-invoice row has no CODINGRESO yet are listed. MAX on the
        ' grouped keys only satisfies GROUP BY; for the two rates it takes the highest value
        ' within the group.
        sql = " SELECT MAX(CB.CODCOBRADOR) AS CODCOBRADOR, " & _
              " MAX(RTRIM(C.NUMCOBRADOR)) AS NUMCOBRADOR, MAX(RTRIM(C.DESCOBRADOR)) AS DESCOBRADOR, " & _
              " MAX(CB.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, " & _
              " MAX(CB.COTIZACION1) AS COTIZACION1, MAX(CB.COTIZACION2) AS COTIZACION2, " & _
              " MAX(RTRIM(TF.CODFORCOBRO)) AS CODFORCOBRO, MAX(RTRIM(TF.DESFORCOBRO)) AS DESFORCOBRO, " & _
              " SUM(CB.IMPORTECOBRO) AS TOTALCOBRADO " & _
              " FROM CAJAFACTURASCREDITO CFC INNER JOIN COBRANZAS CB ON CB.CODCOBRANZA = CFC.CODCOBRANZA " & _
              " AND CB.MON_CODMONEDA = CFC.MON_CODMONEDA " & _
              " AND CB.CODFORCOBRO = CFC.CODFORCOBRO " & _
              " INNER JOIN COBRADOR C ON CB.CODCOBRADOR = C.CODCOBRADOR " & _
              " INNER JOIN MONEDA M ON CB.CODMONEDA = M.CODMONEDA " & _
              " INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = CB.CODFORCOBRO " & _
              " WHERE CFC.CODINGRESO IS NULL " & _
              " AND CB.CODEMPRESA = " & codEmpresa & " " & _
              " AND CB.FECHAPROCESO = CAST(@fecha AS DATETIME) " & _
              " GROUP BY CB.CODCOBRADOR, CB.CODMONEDA, CB.CODFORCOBRO " & _
              " ORDER BY CB.CODCOBRADOR, CB.CODMONEDA, CB.CODFORCOBRO "
        Try
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@fecha", If(fecha, ""))
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            RecorrerCobranzas = dr
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Records one cash income per confirmed row of dtCobranza and links its matching
    ''' credit-invoice collections, all in one transaction. Returns True only after the commit.
    ''' </summary>
    Public Function InsertarCobranzasIngresos(ByVal codEmpresa As Long, ByVal codsucursal As Long, ByVal codUsuario As Long, _
                                              ByVal fechaIngreso As String, ByVal numCaja As Long, ByVal dtCobranza As DataTable, ByVal CodTurno As Long) As Boolean
        Dim cmd As New SqlCommand
        Dim codCobrador As String
        Dim codIngreso As Long
        Dim codTipoEgreso As Long
        Dim codMoneda As Long
        'Ahora la moneda tiene el codForCobro
        Dim codFormaCobro As String
        Dim cotizacion1 As String
        Dim cotizacion2 As String
        Dim importe As String
        Dim observacion As String
        Dim inicioFila As Integer
        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir
        Try
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadUncommitted, "InsertarIngreso")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            ' The first code is read inside the transaction, locking CAJAINGRESOS until the commit so
            ' that another till waits for it, and is then advanced locally for each confirmed row.
            cmd.CommandText = "SELECT ISNULL(MAX(CODINGRESO), 0) + 1 FROM CAJAINGRESOS WITH (UPDLOCK, HOLDLOCK)"
            codIngreso = cmd.ExecuteScalar()
            cmd.Parameters.AddWithValue("@fechaIngreso", If(fechaIngreso, ""))
            ' The register's opening of that shift and day, which CierreCaja closes by.
            cmd.Parameters.AddWithValue("@codTurno", CodTurno)
            cmd.Parameters.AddWithValue("@numCaja", numCaja)
            observacion = "COBROS POR COBRADOR CONFIRMADOS"
            sql = ""
            For i As Integer = 0 To dtCobranza.Rows.Count - 1

                ' Only rows marked exactly "Si" are recorded; any other row is skipped and uses no
                ' code.
                If dtCobranza.Rows(i).Item("CONFIRMAR") = "Si" Then
                    codTipoEgreso = CLng(dtCobranza.Rows(i).Item("CODTIPOEGRESO"))
                    codMoneda = CLng(dtCobranza.Rows(i).Item("CODMONEDA"))
                    codFormaCobro = CStr(dtCobranza.Rows(i).Item("CODFORCOBRO"))
                    cotizacion1 = Convert.ToString(dtCobranza.Rows(i).Item("COTIZACION1"), formato)
                    ' Turns a display value such as "1.234,56" into "1234.56". The thousands dots
                    ' are removed before the decimal comma becomes a dot; doing the steps the
                    ' other way round would also remove the decimal point. A number, as
                    ' RecorrerCobranzas returns it, is first written in es-PY, e.g. "1234,56".
                    cotizacion1 = cotizacion1.Replace(".", "")
                    cotizacion1 = cotizacion1.Replace(",", ".")
                    cotizacion2 = Convert.ToString(dtCobranza.Rows(i).Item("COTIZACION2"), formato)
                    cotizacion2 = cotizacion2.Replace(".", "")
                    cotizacion2 = cotizacion2.Replace(",", ".")
                    importe = Convert.ToString(dtCobranza.Rows(i).Item("TOTALCOBRADO"), formato)
                    importe = importe.Replace(".", "")
                    importe = importe.Replace(",", ".")

                    ' Parameter names carry the row index because every statement in the batch
                    ' shares this one command and its parameter collection.
                    cmd.Parameters.AddWithValue("@cotizacion1_" & i, cotizacion1)
                    cmd.Parameters.AddWithValue("@cotizacion2_" & i, cotizacion2)
                    cmd.Parameters.AddWithValue("@importe" & i, importe)
                    cmd.Parameters.AddWithValue("@codFormaCobro" & i, codFormaCobro)
                    cmd.Parameters.AddWithValue("@codCobrador" & i, dtCobranza.Rows(i).Item("CODCOBRADOR"))
                    cmd.Parameters.AddWithValue("@codMoneda" & i, dtCobranza.Rows(i).Item("CODMONEDA"))
                    cmd.Parameters.AddWithValue("@codForCobro" & i, dtCobranza.Rows(i).Item("CODFORCOBRO"))

                    'Ahora la cabecera tiene los codigo de forma de cobro numerico

                    inicioFila = sql.Length
                    sql = sql & _
                    "INSERT INTO CAJAINGRESOS(CODINGRESO, TIPOINGRESO, CODTIPOEGRESO, " & _
                    "CODUSUARIO, CODEMPRESA, NUMCAJA, " & _
                    "CODMONEDA, COTIZACION1, COTIZACION2, " & _
                    "IMPORTE, FECINGRESO, FECGRA, " & _
                    "OBSERVACION, CODFORCOBRO,CODTURNO, NUMAPERTURA) " & _
                    "VALUES(" & codIngreso & ", 1, " & codTipoEgreso & ", " & _
                    codUsuario & ", " & codEmpresa & ", " & numCaja & ", " & _
                    codMoneda & ", @cotizacion1_" & i & ", @cotizacion2_" & i & ", " & _
                    "@importe" & i & ", @fechaIngreso, GETDATE(), '" & _
                    observacion & "', @codFormaCobro" & i & ", " & CodTurno & ", " & _
                    "(SELECT NUMAPERTURA FROM CAJAAPERTURA WHERE CODTURNO = @codTurno AND NUMCAJA = @numCaja AND FECAPERTURA = @fechaIngreso))" & ControlChars.NewLine

                    sql1 = ""
                    sql1 = "SELECT MAX(CB.CODCOBRANZA) AS CODCOBRANZA, MAX(CB.MON_CODMONEDA) AS MON_CODMONEDA, " & _
                            "MAX(CB.CODFORCOBRO) AS CODFORCOBRO " & _
                             "FROM CAJAFACTURASCREDITO CFC INNER JOIN COBRANZAS CB ON CFC.CODCOBRANZA = CB.CODCOBRANZA " & _
                             "AND CFC.MON_CODMONEDA = CB.MON_CODMONEDA " & _
                             "AND CFC.CODFORCOBRO = CB.CODFORCOBRO " & _
                             "WHERE CFC.CODINGRESO IS NULL " & _
                             "AND CB.CODCOBRADOR = @codCobrador" & i & " " & _
                             "AND CB.CODMONEDA = @codMoneda" & i & " " & _
                             "AND CB.CODFORCOBRO = @codForCobro" & i & " " & _
                             "AND CB.FECHAPROCESO = CAST(@fechaIngreso AS DATETIME)" & _
                             "GROUP BY CB.CODCOBRANZA, CB.MON_CODMONEDA, CB.CODFORCOBRO"
                    Try
                        cmd.CommandText = sql1
                        dr = cmd.ExecuteReader
                        ' With no pending collections left for the row, only its own INSERT is
                        ' dropped; the statements of the rows before it stay in the batch.
                        If Not dr.HasRows Then
                            sql = sql.Remove(inicioFila)
                        End If
                        Do While dr.Read()
                            ' Setting CODINGRESO removes these collections from the pending list
                            ' returned by RecorrerCobranzas.
                            sql = sql & _
                            "UPDATE CAJAFACTURASCREDITO SET CODINGRESO = " & codIngreso & _
                            " WHERE CODCOBRANZA = " & dr("CODCOBRANZA") & " AND MON_CODMONEDA = " & dr("MON_CODMONEDA") & _
                            " AND CODFORCOBRO = " & dr("CODFORCOBRO") & " "
                        Loop
                    Catch ex As Exception
                        ' A failed lookup ends the whole confirmation: the outer handler shows it,
                        ' rolls back and returns False.
                        Throw
                    Finally
                        ' The reader is closed in every case, so the command and connection are
                        ' free for the next group's query and for the final batch.
                        dr.Close()
                    End Try
                    ' Each confirmed group takes the next code, so three confirmed rows get
                    ' codIngreso, codIngreso + 1 and codIngreso + 2. Each group's UPDATEs carry
                    ' the same code as its INSERT.
                    codIngreso += 1
                End If
            Next
            ' All INSERTs and UPDATEs run together here, inside the transaction; before this point
            ' only SELECTs have been executed.
            If sql <> "" Then
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End If
            myTrans.Commit()
            InsertarCobranzasIngresos = True
        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                myTrans.Rollback("InsertarIngreso")
            Catch rex As Exception
                If myTrans.Connection IsNot Nothing Then
                    InsertarCobranzasIngresos = False
                End If
            End Try
            ' Any failure makes the function return False after the rollback attempt.
            InsertarCobranzasIngresos = False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

End Class
