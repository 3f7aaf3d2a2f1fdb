' Undoes a collection (cobranza). For each collected document row, it adds the paid amount back to
' the outstanding balance of either an invoice installment or a promissory-note installment and
' its note. It then deletes the rows tied to the collection code in the payment, allocation,
' cash-breakdown and payroll tables, and removes the collection row last. All statements share one
' command bound to one ReadCommitted transaction, so either everything commits or the rollback
' restores balances and rows together. On error it shows a message box and returns False.
Imports System.Data.SqlClient
Partial Public Class Cobranzas
#Region "ELIMINAR DATOS"
    ''' <summary>
    ''' DetFactura rows must carry Importe, Codventa, CodPagare and Cuota columns. The key is
    ''' trimmed before it is used in the deletions.
    ''' </summary>
    Public Function Eliminar(ByVal valor_de_la_clave_primaria As String, ByVal DetFactura As DataTable) As Boolean
        cnn = New SqlConnection  '  variable de conexion
        Dim cmd As SqlCommand    '  varible para sentencias sql
        Dim con As New BD.ABD    '  variable para abrir conexion bade de datos
        cnn = con.Abrir     ' abrimos conexion
        cmd = cnn.CreateCommand() '  creamos comando de la conexion para procesar 
        '   crear objeto transaccion con nombre
        myTrans = cnn.BeginTransaction(System.Data.IsolationLevel.ReadCommitted, "CobranzasEliminar")
        cmd.Connection = cnn   'asignamos conexión al objeto comand.
        cmd.Transaction = myTrans '  asignamos transaccion al objeto comand.
        Try
            'documentos cobrados
            Dim Importe As Decimal
            Dim i As Integer
            ' With an empty table, no balance is restored and only the deletions run.
            If DetFactura.Rows.Count > 0 Then
                ' recorremos cada fila
                For i = 0 To DetFactura.Rows.Count - 1
                    Importe = DetFactura.Rows(i).Item("Importe")
                    ' The same command is reused for every row, so the parameters from the
                    ' previous row are cleared first. The amount goes as a parameter, so its
                    ' decimals do not depend on the culture.
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@IMPORTE", Importe)
                    cmd.Parameters.AddWithValue("@CODVENTA", DetFactura.Rows(i).Item("Codventa"))
                    cmd.Parameters.AddWithValue("@CODPAGARE", DetFactura.Rows(i).Item("CodPagare"))
                    cmd.Parameters.AddWithValue("@CUOTA", DetFactura.Rows(i).Item("Cuota"))
                    ' CodPagare 0 selects an invoice installment. For example, a row with Importe
                    ' 150, Codventa 10 and Cuota 2 raises SALDOCUOTA of sale 10, installment 2, by
                    ' 150. A nonzero CodPagare updates both the note installment and the note
                    ' total by the same amount, which keeps them in step.
                    If DetFactura.Rows.Item(i).Item("CodPagare") = 0 Then

                        sql = "UPDATE FACTURACOBRAR SET SALDOCUOTA = SALDOCUOTA+ @IMPORTE" & _
                     " WHERE CODVENTA = @CODVENTA AND CODNUMEROCUOTA = @CUOTA"
                        cmd.CommandText = sql
                        cmd.ExecuteNonQuery()

                    Else


                        sql = ""
                        sql = "UPDATE PAGARECUOTAS SET SALDO = SALDO+ @IMPORTE" & _
                    " WHERE CODPAGARE = @CODPAGARE" & _
                    " AND NUMEROCUOTA = @CUOTA"
                        cmd.CommandText = sql
                        cmd.ExecuteNonQuery()

                        sql = ""
                        sql = "UPDATE PAGARE SET SALDOPAGARE = SALDOPAGARE+ @IMPORTE" & _
                          " WHERE CODPAGARE = @CODPAGARE"
                        cmd.CommandText = sql
                        cmd.ExecuteNonQuery()

                    End If
                Next
            End If

            ' The per-row parameters are replaced by the single @CODCOBRANZA parameter, which
            ' every statement below reuses.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@CODCOBRANZA", valor_de_la_clave_primaria.Trim())

            sql = ""
            sql = "DELETE FROM CHEQUERECIBIDO WHERE CODCOBRANZA = @CODCOBRANZA"
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            sql = ""
            sql = "DELETE FROM TARJETA WHERE CODCOBRANZA = @CODCOBRANZA"
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            sql = ""
            sql = "DELETE FROM NOTACREDITO WHERE CODCOBRANZA = @CODCOBRANZA"
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            sql = ""
            sql = "DELETE FROM DEFINIDOS WHERE CODCOBRANZA = @CODCOBRANZA"
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            sql = ""
            sql = "DELETE FROM FACTURAAFECTADA WHERE CODCOBRANZA = @CODCOBRANZA"
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            sql = ""
            sql = "DELETE FROM FACTURAAFECTADA2 WHERE CODCOBRANZA = @CODCOBRANZA"
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            ' The receipt's applications go with the allocations they point to, so none is left on an
            ' allocation code that a later receipt takes.
            sql = ""
            sql = "DELETE FROM APLICACIONRECIBO WHERE CODCOBRANZA = @CODCOBRANZA"
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = "DELETE FROM CAJAFACTURASCREDITO WHERE CODCOBRANZA = @CODCOBRANZA"
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' This is one batch. Both detail deletes find their rows through DESGLOSEBILLETE, so
            ' the header delete must come last; otherwise the subqueries would match nothing and
            ' the detail rows would stay.
            sql = " DELETE FROM DESGLOSEBILLETEDET WHERE CODDESGLOSE IN (SELECT DISTINCT CODDESGLOSE FROM DESGLOSEBILLETE WHERE CODCOBRANZA = " & _
            " @CODCOBRANZA )" & _
            " DELETE FROM DESGLOSEBILLETEDETALLE WHERE CODDESGLOSE IN (SELECT DISTINCT CODDESGLOSE FROM DESGLOSEBILLETE WHERE CODCOBRANZA = " & _
            " @CODCOBRANZA )" & _
            " DELETE FROM DESGLOSEBILLETE WHERE CODCOBRANZA = " & _
            " @CODCOBRANZA "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()



            sql = ""

            ' Takes the highest movement linked to the collection and removes its detail line for
            ' the highest linked employee. It deletes the movement header only if no detail lines
            ' remain. With no FACTURAAFECTADARRHH rows, @CODMOVI is NULL and nothing is deleted.
            ' This batch must run before FACTURAAFECTADARRHH is cleared, since both lookups read
            ' that table.
            sql = " DECLARE @CODMOVI AS NUMERIC " & _
                    " SET @CODMOVI = (SELECT MAX(CODMOVI) " & _
                                        " FROM FACTURAAFECTADARRHH F INNER JOIN MOVISUELDO M ON M.NUMMOVI = F.NUMMOVI " & _
                                        " WHERE F.CODCOBRANZA = @CODCOBRANZA)" & _
                    " DELETE MOVISUELDODETALLE " & _
                    " WHERE CODMOVI = @CODMOVI " & _
                      " AND CODEMPLEADO = (SELECT MAX(CODEMPLEADO) " & _
                                            " FROM FACTURAAFECTADARRHH " & _
                                            " WHERE CODCOBRANZA = @CODCOBRANZA)" & _
                    " DELETE MOVISUELDO  " & _
                    " WHERE CODMOVI = @CODMOVI " & _
                      " AND (SELECT COUNT(*) FROM MOVISUELDODETALLE WHERE CODMOVI = @CODMOVI) = 0 "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""

            sql = "DELETE FROM FACTURAAFECTADARRHH WHERE CODCOBRANZA = @CODCOBRANZA"
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM COBRANZAS WHERE CODCOBRANZA = @CODCOBRANZA"
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()


            ' Commit is reached only after every statement has run without an exception.
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                ' If the rollback itself throws a SqlException while the transaction still has a
                ' connection, that error is shown and the original one is not. Otherwise control
                ' falls through to report the original exception.
                myTrans.Rollback("CobranzasEliminar")
            Catch ex2 As SqlException
                If Not myTrans.Connection Is Nothing Then
                    MsgBox("Error" & vbCrLf & ex2.Message)
                    Return False

                End If
            End Try
            MsgBox("Error" & vbCrLf & ex.Message)
            Return False
        Finally
            ' The Finally block runs even after Return, so the connection is closed on success and
            ' on failure.
            cnn.Close()
            con.Cerrar(cnn)
        End Try
    End Function
#End Region
End Class
