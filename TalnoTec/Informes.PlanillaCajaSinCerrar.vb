Imports System.Data.SqlClient
Imports BD
Imports Funcion
Imports TxtMoneda
Imports System.Drawing.Printing
Imports TicketCS

Partial Public Class Informes

#Region "PLANILLA DE RENDICION DE CAJA"

    ''' <summary>
    ''' Builds the data for an unclosed cash register statement and returns it as a DataSet with a
    ''' "Detalle" table of movements and a "Cabecera" table with one header row. One SQL query joins
    ''' six groups of rows: payments by form of collection, change handed back, credit sales, voided
    ''' invoices, miscellaneous income and miscellaneous expenses. The register and payment groups
    ''' only include rows with no closing number, and each group's ORDEN value, 1 to 5, places it in
    ''' the report. The caller passes filters as ready-made SQL fragments. Each row read is copied
    ''' into Detalle, with its amount converted into the report currency.
    ''' </summary>
    Public Function infPlanillaRendicionCajaSinCerrar(ByVal Caja As String, ByVal Fecha As String, ByVal fecha2 As String, _
                                       ByVal codMoneda As Long, ByVal moneda As String, _
                                       ByVal cotizacion As String, ByVal canDecimales As Integer, _
                                       ByVal condicionesIngreso As String, ByVal condicionesEgreso As String, _
                                       ByVal condicionesVenta As String, ByVal NumTurnoDesde As String, _
                                       ByVal NumturnoHasta As String, ByVal desturno1 As String, _
                                       ByVal desturno2 As String, ByVal numapertura As String, ByVal CONDICIONESAPERTURA As String) As DataSet

        ' Empties the dataset shared with other report methods so rows left by an earlier call are
        ' not mixed with this report's rows.
        ds.Clear()
        sql = ""

        ' The condition strings are pasted straight after the company filter and before the fixed
        ' AND clauses, so each must be empty or start with its own AND. Rows with ORDEN 1 mix
        ' payments with change: a sale paid 1000 that gave back 200 yields a 1000 payment row and
        ' a -200 EFECTIVO row, netting 800. A sale's amount is exempt plus taxed plus VAT minus
        ' discount, so 100 + 200 + 20 - 10 gives 310. Sales rows carry CODTURNO 0 and empty shift
        ' text, so the final ORDER BY groups them under shift code 0 within each register.
        sql = " SELECT CONVERT(VARCHAR, CI.FECINGRESO, 103) AS FECHA, " & _
                " C.NUMCAJA AS NUMCAJA," & _
                " (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
                " CI.FECINGRESO AS FECHAORDEN, " & _
                " 1 AS ORDEN," & _
                " 'VENTAS POR FACTURA CONTADO' AS TITULO, " & _
                " RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO, RTRIM(TF.DESFORCOBRO) AS CONCEPTO," & _
                " '' AS OBSERVACION, " & _
                " M.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
                " CF.IMPORTE," & _
                " (CF.IMPORTE * CF.COTIZACION1) AS IMPORTEINFORME, " & _
                " ISNULL(RTRIM(T.NUMTIPOTARJE), '') AS NUMTARJETA," & _
                " ISNULL(RTRIM(DESTARJETA), '') AS TARJETA, " & _
                " RTRIM(TU.NUMTURNO) AS NUMTURNO, RTRIM(TU.DESTURNO) AS DESTURNO, TU.CODTURNO AS CODTURNO" & _
                " FROM CAJAINGRESOS CI INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & _
                " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
                " INNER JOIN CAJAFORMACOBRO CF ON CI.CODINGRESO = CF.CODINGRESO " & _
                " INNER JOIN TIPOFORMACOBRO TF ON CF.CODFORCOBRO = TF.CODFORCOBRO " & _
                " INNER JOIN MONEDA M ON CF.CODMONEDA = M.CODMONEDA " & _
                " INNER JOIN TURNO TU ON CI.CODTURNO = TU.CODTURNO " & _
                " LEFT OUTER JOIN CAJATARJETAS CJ ON CF.CODFORMACOBRO = CJ.CODFORMACOBRO AND CF.CODINGRESO = CJ.CODINGRESO " & _
                " LEFT OUTER JOIN TIPOTARJETA T ON CJ.CODTARJETA = T.CODTARJETA " & _
                " WHERE CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & _
                " AND CI.NUMCIERRE IS NULL " & _
            " UNION ALL " & _
                " SELECT CONVERT(VARCHAR, CI.FECINGRESO, 103) AS FECHA, " & _
                " C.NUMCAJA AS NUMCAJA," & _
                " (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
                " CI.FECINGRESO AS FECHAORDEN, " & _
                " 1 AS ORDEN," & _
                " 'VENTAS POR FACTURA CONTADO' AS TITULO, " & _
                " 'EFE' NUMFORCOBRO, 'EFECTIVO' AS CONCEPTO, " & _
                " '' AS OBSERVACION, " & _
                " M.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
                " -1 * CI.VUELTO AS IMPORTE," & _
                " -1 * (CI.VUELTO * CI.COTIZACION1) AS IMPORTEINFORME, " & _
                " '' AS NUMTARJETA," & _
                " '' AS TARJETA, " & _
                " RTRIM(TU.NUMTURNO) AS NUMTURNO, RTRIM(TU.DESTURNO) AS DESTURNO, TU.CODTURNO AS CODTURNO" & _
                " FROM CAJAINGRESOS CI INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & _
                " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
                " INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA " & _
                " INNER JOIN TURNO TU ON CI.CODTURNO = TU.CODTURNO " & _
                " WHERE CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & _
                " AND CI.VUELTO IS NOT NULL " & _
                " AND CI.VUELTO > 0 " & _
                " AND CI.NUMCIERRE IS NULL " & _
            " UNION ALL " & _
                " SELECT CONVERT(VARCHAR, V.FECHAVENTA, 103) AS FECHA, " & _
                " C.NUMCAJA AS NUMCAJA," & _
                " (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
                " V.FECHAVENTA AS FECHAORDEN, " & _
                " 2 AS ORDEN," & _
                " 'VENTAS POR FACTURA CRÉDITO' AS TITULO, " & _
                " (RTRIM(TC.NUMTIPOCOMPRO) + ' ' + RTRIM(V.NUMVENTA)) NUMFORCOBRO, (RTRIM(TC.NUMTIPOCOMPRO) + ' ' + RTRIM(V.NUMVENTA)) + ' - ' + LTRIM(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CONCEPTO, " & _
                " '' AS OBSERVACION, " & _
                " M.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
                " (V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) AS IMPORTE, " & _
                " ((V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) * V.COTIZACION1) AS IMPORTEINFORME, " & _
                " '' AS NUMTARJETA," & _
                " '' AS TARJETA, " & _
                " '' AS NUMTURNO, '' AS DESTURNO, 0 AS CODTURNO" & _
                " FROM VENTAS V INNER JOIN COBRADOR CB ON V.CODUSUARIO = CB.USUARIO " & _
                " INNER JOIN CAJA C ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
                " INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA " & _
                " INNER JOIN CLIENTES CL ON V.CODCLIENTE = CL.CODCLIENTE " & _
                " INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
                " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA= V.NUMAPERTURA " & _
                " WHERE V.CODEMPRESA = " & empCodigo & " " & condicionesVenta & CONDICIONESAPERTURA & _
                " AND V.MODALIDADPAGO = 1 " & _
                " AND V.ESTADO = 0 " & _
            " UNION ALL " & _
                " SELECT CONVERT(VARCHAR, V.FECHAVENTA, 103) AS FECHA, " & _
                " C.NUMCAJA AS NUMCAJA," & _
                " (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
                " V.FECHAVENTA AS FECHAORDEN, " & _
                " 3 AS ORDEN," & _
                " 'FACTURAS ANULADAS' AS TITULO, " & _
                " (RTRIM(TC.NUMTIPOCOMPRO) + ' ' + RTRIM(V.NUMVENTA)) NUMFORCOBRO, (RTRIM(TC.NUMTIPOCOMPRO) + ' ' + RTRIM(V.NUMVENTA)) + ' - ' + LTRIM(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CONCEPTO, " & _
                " '' AS OBSERVACION, " & _
                " M.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
                " (V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) AS IMPORTE, " & _
                " ((V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) * V.COTIZACION1) AS IMPORTEINFORME, " & _
                " '' AS NUMTARJETA," & _
                " '' AS TARJETA, " & _
                " '' AS NUMTURNO, '' AS DESTURNO, 0 AS CODTURNO" & _
                " FROM VENTAS V INNER JOIN COBRADOR CB ON V.CODUSUARIO = CB.USUARIO " & _
                " INNER JOIN CAJA C ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
                " INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA " & _
                " INNER JOIN CLIENTES CL ON V.CODCLIENTE = CL.CODCLIENTE " & _
                " INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
                " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA= V.NUMAPERTURA " & _
                " WHERE V.CODEMPRESA = " & empCodigo & " " & condicionesVenta & CONDICIONESAPERTURA & _
                " AND V.ESTADO = 1 " & _
            " UNION ALL " & _
                " SELECT CONVERT(VARCHAR(10), CI.FECINGRESO, 103) AS FECHA, " & _
                " C.NUMCAJA AS NUMCAJA," & _
                " (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
                " CAST(CI.FECINGRESO AS DATETIME) AS FECHAORDEN, " & _
                " 4 AS ORDEN," & _
                " 'INGRESOS VARIOS' AS TITULO, " & _
                " RTRIM(TE.NUMTIPOEGRESO) AS NUMFORCOBRO, RTRIM(TE.DESTIPOEGRESO) AS CONCEPTO, " & _
                " '' AS OBSERVACION, " & _
                " CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
                " CI.IMPORTE AS IMPORTE, " & _
                " (CI.IMPORTE * CI.COTIZACION1) AS IMPORTEINFORME, " & _
                " '' AS NUMTARJETA," & _
                " '' AS TARJETA, " & _
                " RTRIM(TU.NUMTURNO) AS NUMTURNO, RTRIM(TU.DESTURNO) AS DESTURNO, TU.CODTURNO AS CODTURNO" & _
                " FROM CAJAINGRESOS CI INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & _
                " INNER JOIN TIPOEGRESO TE ON CI.CODTIPOEGRESO = TE.CODTIPOEGRESO " & _
                " INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA " & _
                " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
                " INNER JOIN TURNO TU ON CI.CODTURNO = TU.CODTURNO " & _
                " WHERE CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & _
                " AND CI.TIPOINGRESO = 1 " & _
                " AND CI.NUMCIERRE IS NULL " & _
            " UNION ALL " & _
                " SELECT CONVERT(VARCHAR(10), CE.FECHAMOVIMIENTO, 103) AS FECHA, " & _
                " C.NUMCAJA AS NUMCAJA," & _
                " (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
                " CE.FECHAMOVIMIENTO AS FECHAORDEN, " & _
                " 5 AS ORDEN," & _
                " 'EGRESOS VARIOS' AS TITULO, " & _
                " RTRIM(TE.NUMTIPOEGRESO) AS NUMFORCOBRO, RTRIM(TE.DESTIPOEGRESO) AS CONCEPTO, " & _
                " RTRIM(CE.OBSERVACION), " & _
                " CE.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
                " CE.IMPORTE AS IMPORTE, " & _
                " (CE.IMPORTE * CE.COTIZACION1) AS IMPORTEINFORME, " & _
                " '' AS NUMTARJETA," & _
                " '' AS TARJETA, " & _
                " RTRIM(TU.NUMTURNO) AS NUMTURNO, RTRIM(TU.DESTURNO) AS DESTURNO, TU.CODTURNO AS CODTURNO" & _
                " FROM CAJAEGRESOS CE INNER JOIN CAJA C ON CE.NUMCAJA = C.NUMCAJA " & _
                " INNER JOIN TIPOEGRESO TE ON CE.CODTIPOEGRESO = TE.CODTIPOEGRESO " & _
                " INNER JOIN MONEDA M ON CE.CODMONEDA = M.CODMONEDA " & _
                " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
                " INNER JOIN TURNO TU ON CE.CODTURNO = TU.CODTURNO " & _
                " WHERE CE.CODEMPRESA = " & empCodigo & " " & condicionesEgreso & _
                " AND CE.NUMCIERRE IS NULL " & _
                " ORDER BY NUMCAJA, CODTURNO, ORDEN, CONCEPTO, NUMMONEDA, TARJETA "


        ' Any failure from here on, whether on the XML, the connection, the query or a conversion,
        ' is shown to the user and leaves whatever rows were added so far in the returned dataset.
        Try

            ' Loads the dataset from the file at direccion, which must provide the Detalle and
            ' Cabecera tables that the code below looks up by name.
            ds.ReadXml(direccion)

            ' ser opens the shared connection and ser.Cerrar releases it in Finally, so the reader
            ' has to be closed before that call.
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql

            ' Rows arrive sorted by register, shift, ORDEN, concept, currency and card, and are
            ' added to Detalle in that order.
            dr = cmd.ExecuteReader
            While dr.Read
                row = ds.Tables("Detalle").NewRow
                row.Item("Campo1") = dr.Item("FECHA")
                row.Item("Campo2") = dr.Item("CAJA")
                row.Item("Campo3") = dr.Item("NUMFORCOBRO")
                row.Item("Campo4") = dr.Item("CONCEPTO")
                row.Item("Campo8") = dr.Item("NUMTURNO")
                row.Item("Campo9") = dr.Item("DESTURNO")

                ' Card payments show the card code and name in Campo5 and Campo6 and are marked
                ' "TAR" in Campo7. Every other row shows its currency there instead. Only the
                ' first query group can produce a non-empty card name.
                If dr.Item("TARJETA") = "" Then
                    row.Item("Campo5") = dr.Item("NUMMONEDA")
                    row.Item("Campo6") = dr.Item("DESMONEDA")
                    row.Item("Campo7") = ""
                Else
                    row.Item("Campo5") = dr.Item("NUMTARJETA")
                    row.Item("Campo6") = dr.Item("TARJETA")
                    row.Item("Campo7") = "TAR"
                End If

                ' Numero1 keeps the amount in the movement's own currency, while Numero2 below
                ' holds it in the currency chosen for the report.
                row.Item("Numero1") = dr.Item("IMPORTE")

                'multimoneda
                If codMoneda = dr.Item("CODMONEDA") Then
                    ' When the movement's currency is the report currency, the amount is copied
                    ' unchanged, which avoids rounding.
                    row.Item("Numero2") = dr.Item("IMPORTE")
                Else
                    ' IMPORTEINFORME is the amount times the movement's own rate, and dividing by
                    ' the report rate converts it. For example, 10 at rate 7000 gives 70000, which
                    ' divided by a cotizacion of "7000" and rounded to canDecimales gives 10. The
                    ' cotizacion string is converted at run time, so a non-numeric value throws
                    ' and ends the loop through the outer Catch.
                    row.Item("Numero2") = Math.Round(dr.Item("IMPORTEINFORME") / cotizacion, canDecimales)
                End If

                ' VEMOS SI ES UNA NOTA DE CREDITO.
                Try
                    ' Substring throws when the code is shorter than two characters, such as "E"
                    ' or an empty value from a NULL column. The inner Catch turns that case into
                    ' an empty Campo10 so the row is still added.
                    If dr.Item("NUMFORCOBRO").ToString.Substring(0, 2) = "NC" Then
                        row.Item("Campo10") = "NC"
                    Else
                        row.Item("Campo10") = ""
                    End If
                Catch ex As Exception
                    row.Item("Campo10") = ""
                End Try

                ' ORDEN and TITULO let the report group and head the sections. In the expense
                ' group, OBSERVACION is unaliased but still takes that name from the first SELECT
                ' of the UNION, so the lookup by name works for every group.
                row.Item("Campo11") = dr.Item("ORDEN")
                row.Item("Campo12") = dr.Item("TITULO")
                row.Item("Campo13") = dr.Item("OBSERVACION")

                ' The row only joins Detalle here, once every field is set, so a conversion
                ' failure earlier in the loop leaves that row out.
                ds.Tables("Detalle").Rows.Add(row)
            End While


            'CONTROLES
            row = ds.Tables("Cabecera").NewRow
            ' The header row is built after the detail loop, so it is missing whenever that loop
            ' fails. It holds the company description and the caller's date, register, currency,
            ' shift names, rate and opening number.
            row.Item("Campo1") = empDescripcion
            row.Item("Campo2") = Fecha
            row.Item("Campo4") = Caja
            row.Item("Campo6") = moneda
            row.Item("Campo7") = desturno1
            row.Item("Campo8") = desturno2
            row.Item("Numero2") = cotizacion
            row.Item("Campo9") = numapertura
            ds.Tables("Cabecera").Rows.Add(row)


        Catch ex As Exception
            ' The error is only displayed and not rethrown, so the caller always receives ds and
            ' cannot tell a failed run from an empty one.
            MsgBox(ex.ToString)
        Finally
            ' The reader is closed only if one was assigned, for example when the failure happened
            ' before ExecuteReader.
            If Not dr Is Nothing Then
                dr.Close()
            End If
            ' Runs on success and on failure, so the shared connection is released either way.
            ser.Cerrar(sqlc)
        End Try

        ' The returned object is the same dataset this method clears at its start, so a later call
        ' to it empties what an earlier caller received.
        Return ds


    End Function

#End Region

End Class
