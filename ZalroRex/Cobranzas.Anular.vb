' Reverses a sale and loads the data needed to undo a collection. anular runs three kinds of
' statements in one transaction: it returns each detail row's quantity to branch stock, deletes
' the sale's receivables when collection rows were passed, and sets the sale state to 1.
' dtCobranzasAnular reads one collection header, and DsRecorrerBilletes loads its banknote
' breakdown. All three methods share the class fields cnn, sql, cmd and da, so they must not run
' at the same time.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports BD
Imports Funcion
Partial Public Class Cobranzas

    Public Function anular(ByVal cod_venta As Long, ByVal codigo_sucursal As Long, ByVal detalles As DataTable, ByVal detcobranza As DataTable) As Boolean
        cnn = New SqlConnection
        cnn = ser.Abrir()

        Dim mTransacciones As SqlCommand = cnn.CreateCommand
        ' The transaction name here is the same one passed to Rollback below, so both refer to
        ' this transaction.
        Dim Ftran As SqlTransaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "Comprobanteventas")
        Dim resultado As Boolean
        mTransacciones.Connection = cnn
        mTransacciones.Transaction = Ftran
        Try


            Dim cantidad As String
            For i = 0 To detalles.Rows.Count - 1
                cantidad = detalles.Rows(i)("cantidad")
                ' Converts a comma-decimal string to invariant format, for example "1.234,5"
                ' becomes "1234,5", then "1234.5", which parses to 1234.5.
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")
                sql = ""
                sql = "UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + @cantidad WHERE CODSUCURSAL = " & codigo_sucursal & " AND CODPRODUCTO = @codproducto"
                ' The same command runs once per row, so the previous row's parameters must be
                ' cleared first.
                mTransacciones.Parameters.Clear()
                mTransacciones.Parameters.AddWithValue("@cantidad", Decimal.Parse(cantidad, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture))
                mTransacciones.Parameters.AddWithValue("@codproducto", detalles.Rows(i)("Codproducto"))
                mTransacciones.CommandText = sql
                mTransacciones.ExecuteNonQuery()
            Next

            ' Only the row count of detcobranza is checked; none of its values are read.
            If detcobranza.Rows.Count > 0 Then
                sql = ""
                sql = "DELETE FROM FACTURACOBRAR WHERE CODVENTA = " & cod_venta & ""
                mTransacciones.CommandText = sql
                mTransacciones.ExecuteNonQuery()
            End If

            sql = ""
            sql = "UPDATE VENTAS SET ESTADO = 1 WHERE CODVENTA = " & cod_venta & ""
            mTransacciones.CommandText = sql
            mTransacciones.ExecuteNonQuery()

            ' Nothing is committed until every update and delete has succeeded; any exception
            ' before this point rolls back all of them.
            Ftran.Commit()
            resultado = True
        Catch ex As Exception
            Try
                ' If Rollback itself throws a SqlException while the transaction still has a
                ' connection, the method returns False at once. The Finally block still closes the
                ' connection.
                Ftran.Rollback("Comprobanteventas")
            Catch ex2 As SqlException
                If Not Ftran.Connection Is Nothing Then
                    resultado = False
                    Return resultado
                End If
            End Try
            resultado = False
        Finally
            ser.Cerrar(cnn)
        End Try
        Return resultado
    End Function


    ''' <summary>
    ''' Returns an empty table when no collection matches. Query errors are not caught here; they
    ''' propagate to the caller after the connection is closed.
    ''' </summary>
    Public Function dtCobranzasAnular(ByVal codigocobranza As Long) As DataTable
        Dim dt As New DataTable("COBRANZA")

        ser = New ABD
        cnn = ser.Abrir()
        sql = ""
        sql = "SELECT CODEMPRESA,CODSUCURSAL,CODMONEDA,MON_CODMONEDA,MONEDARECIBO,CODCOMPROBANTE, " & _
                "CODCOBRADOR, CODCLIENTE, CODFORCOBRO,NUMCOMPROBANTE, " & _
                "TIPCOBRO,IMPORTECOBRO,SALDOCOBRO, FECHACOBRO, TOTALDESCUENTO, COTIZACION1, COTIZACION2, " & _
                "COTIZACION1MR, COTIZACION2MR, FECGRA, VUELTOMR, FECHAPROCESO, IMPORTERECIBO, SALDORECIBO " & _
                "FROM COBRANZAS WHERE CODCOBRANZA =" & codigocobranza & " "

        Try
            cmd = New SqlCommand(sql, cnn)
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)

            Return dt
        Finally
            ser.Cerrar(cnn)
        End Try

    End Function

    Public Function DsRecorrerBilletes(ByVal CodCobranza As Long, ByVal Mon_codMoneda As Long, ByVal codForCobro As Long) As DataTable
        ' dtBilletes is a shared field that is cleared and refilled on each call, so any table
        ' returned earlier shows the new rows.
        dtBilletes.Rows.Clear()
        Dim ConT As New ABD
        cnn = ConT.Abrir()
        sql = ""
        ' IMPORTE is the note value times the count, for example 3 notes of 100 give 300. Rows are
        ' sorted by breakdown, with the highest note first.
        sql = " SELECT DD.CODDESGLOSE AS CODDESGLOSE, DD.CODBILLETE AS CODBILLETE, RTRIM(B.DESBILLETE) AS BILLETE, " & _
                " DD.CANTIDAD AS CANTIDAD, DD.IMPORTE AS VALOR, DD.IMPORTE * DD.CANTIDAD AS IMPORTE " & _
                " FROM DESGLOSEBILLETEDET DD " & _
                " INNER JOIN DESGLOSEBILLETEDETALLE DB ON DD.CODDESGLOSE = DB.CODDESGLOSE AND DD.CODMONEDA = DB.CODMONEDA " & _
                " INNER JOIN DESGLOSEBILLETE D ON D.CODDESGLOSE = DB.CODDESGLOSE " & _
                " INNER JOIN BILLETES B ON DD.CODBILLETE = B.CODBILLETE " & _
                " INNER JOIN COBRANZAS CO ON D.CODCOBRANZA = CO.CODCOBRANZA AND D.MON_CODMONEDA " & _
                " = CO.MON_CODMONEDA AND D.CODFORCOBRO = CO.CODFORCOBRO " & _
                " WHERE D.CODCOBRANZA =  " & CodCobranza & " AND D.MON_CODMONEDA = " & Mon_codMoneda & _
                "  AND D.CODFORCOBRO = " & codForCobro & "  " & _
                " ORDER BY DD.CODDESGLOSE, DD.IMPORTE DESC "
        Try
            cmd = New SqlCommand(sql, cnn)
            da = New SqlDataAdapter(cmd)
            da.Fill(dtBilletes)
        Catch ex As Exception
            ' On failure the error is shown to the user, and whatever rows were loaded, possibly
            ' none, are still returned.
            MsgBox(ex.ToString())
        Finally
            ConT.Cerrar(cnn)
        End Try
        Return dtBilletes
    End Function

End Class
