Imports System.Data.SqlClient
Imports System.Data
Imports BD
Imports Funcion
Imports System.Math

Partial Public Class Informes

    ''' <summary>
    ''' Builds two report DataSets: one lists cash-register income and expense movements, the other
    ''' lists sales invoices split into cash and credit amounts. Each function clears the shared ds
    ''' and builds one SQL statement in the shared sql field. It then reloads the layout with
    ''' ds.ReadXml(direccion), opens sqlc through ser, and copies the reader into a "Detalle" table
    ''' before adding one "Cabecera" row of filter labels. Amounts in a currency other than
    ''' codMoneda are converted through the stored rate and the caller's cotizacion. Because ds,
    ''' cmd, dr and row are shared fields, each call empties and refills the DataSet that an earlier
    ''' call returned.
    ''' </summary>
    Public Function infControlCargaMovimientosIngresoEgreso(ByVal desdeCaja As String, ByVal hastaCaja As String, _
    ByVal desdeFecha As String, ByVal hastaFecha As String, _
    ByVal codMoneda As Long, ByVal moneda As String, ByVal cotizacion As String, _
    ByVal canDecimales As Integer, ByVal condicionesIngreso As String, ByVal condicionesEgreso As String, ByVal NumTurnoDesde As String, ByVal NumturnoHasta As String, _
    ByVal desturno1 As String, ByVal desturno2 As String) As DataSet


        ' Clearing first keeps rows from a previous report out of this one.
        ds.Clear()
        sql = ""
        ' Both SELECTs return the same columns, so UNION ALL can stack them: MOVIMIENTO is 1 for
        ' CAJAINGRESOS rows with TIPOINGRESO = 1 and 2 for CAJAEGRESOS rows. The condition strings
        ' are appended verbatim after the company filter, so each must be empty or start with AND
        ' and use its own branch's alias (CI or CE). The ORDER BY sorts the combined set, so
        ' within one date, caja, turno and payment form, income lines come before expense lines.
        sql = "SELECT 1 AS MOVIMIENTO, CONVERT(VARCHAR(10), CI.FECINGRESO, 103) AS FECHA, " & _
              "CAST(CI.FECINGRESO AS DATETIME) AS FECHAORDEN, " & _
              "(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
              "CI.CODINGRESO AS NUMERO, CI.OBSERVACION AS OBSERVACION, RTRIM(TE.NUMTIPOEGRESO) AS NUMCONCEPTO, " & _
              "RTRIM(TE.DESTIPOEGRESO) AS CONCEPTO, CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
              "RTRIM(M.DESMONEDA) AS DESMONEDA, CI.COTIZACION1 AS COTIZACION, " & _
              "CI.IMPORTE AS IMPORTE, (CI.IMPORTE * CI.COTIZACION1) AS IMPORTEINFORME, " & _
              "RTRIM(F.NUMFORCOBRO) AS NUMFORCOBRO, RTRIM(F.DESFORCOBRO) AS DESFORCOBRO, " & _
              "RTRIM(T.NUMTURNO) AS NUMTURNO, RTRIM(T.DESTURNO) AS DESTURNO, T.CODTURNO AS CODTURNO " & _
              "FROM CAJA C, SUCURSAL S, CAJAINGRESOS CI, TIPOEGRESO TE, MONEDA M, COBRADOR CB, " & _
              "TIPOFORMACOBRO F, TURNO T " & _
              "WHERE C.CODSUCURSAL = S.CODSUCURSAL AND C.CODCOBRADOR = CB.CODCOBRADOR AND " & _
              "C.NUMCAJA = CI.NUMCAJA AND CI.CODTIPOEGRESO = TE.CODTIPOEGRESO AND " & _
              "CI.CODMONEDA = M.CODMONEDA AND CI.CODFORCOBRO = F.CODFORCOBRO AND CI.CODTURNO = T.CODTURNO AND CI.TIPOINGRESO = 1 AND " & _
              "CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & _
              " UNION ALL SELECT 2 AS MOVIMIENTO, CONVERT(VARCHAR(10), CE.FECHAMOVIMIENTO, 103) AS FECHA, " & _
              "CAST(CE.FECHAMOVIMIENTO AS DATETIME) AS FECHAORDEN, " & _
              "(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
              "CE.CODEGRESO AS NUMERO, CE.OBSERVACION AS OBSERVACION, RTRIM(TE.NUMTIPOEGRESO) AS NUMCONCEPTO, " & _
              "RTRIM(TE.DESTIPOEGRESO) AS CONCEPTO, CE.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
              "RTRIM(M.DESMONEDA) AS DESMONEDA, CE.COTIZACION1 AS COTIZACION, " & _
              "CE.IMPORTE AS IMPORTE, (CE.IMPORTE * CE.COTIZACION1) AS IMPORTEINFORME, " & _
              "RTRIM(F.NUMFORCOBRO) AS NUMFORCOBRO, RTRIM(F.DESFORCOBRO) AS DESFORCOBRO, " & _
              "RTRIM(T.NUMTURNO) AS NUMTURNO, RTRIM(T.DESTURNO) AS DESTURNO, T.CODTURNO AS CODTURNO " & _
              "FROM CAJA C, SUCURSAL S, CAJAEGRESOS CE, TIPOEGRESO TE, MONEDA M, COBRADOR CB, " & _
              "TIPOFORMACOBRO F, TURNO T " & _
              "WHERE C.CODSUCURSAL = S.CODSUCURSAL AND C.CODCOBRADOR = CB.CODCOBRADOR AND " & _
              "C.NUMCAJA = CE.NUMCAJA AND CE.CODTIPOEGRESO = TE.CODTIPOEGRESO AND " & _
              "CE.CODMONEDA = M.CODMONEDA AND CE.CODFORCOBRO = F.CODFORCOBRO AND CE.CODTURNO = T.CODTURNO AND " & _
              "CE.CODEMPRESA = " & empCodigo & " " & condicionesEgreso & _
              " ORDER BY FECHAORDEN, CAJA, CODTURNO, NUMFORCOBRO, MOVIMIENTO, NUMERO"


        Try

            ' ReadXml runs after Clear and before the loop, because the loop and the header code
            ' both need the "Detalle" and "Cabecera" tables.
            ds.ReadXml(direccion)
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader()

            While (dr.Read())


                row = ds.Tables("Detalle").NewRow()
                row.Item("Campo1") = dr.Item("FECHA")
                row.Item("Campo2") = dr.Item("CAJA")
                row.Item("Campo3") = dr.Item("NUMCONCEPTO")
                row.Item("Campo4") = dr.Item("CONCEPTO")
                row.Item("Campo5") = dr.Item("NUMMONEDA")
                row.Item("Campo6") = dr.Item("OBSERVACION")
                row.Item("Campo7") = dr.Item("NUMFORCOBRO")
                row.Item("Campo8") = dr.Item("DESFORCOBRO")
                row.Item("Campo9") = dr.Item("NUMTURNO")
                row.Item("Campo10") = dr.Item("DESTURNO")
                row.Item("Numero1") = dr.Item("NUMERO")
                row.Item("Numero2") = dr.Item("COTIZACION")
                row.Item("Numero3") = dr.Item("IMPORTE")

                ' In the same currency, the original IMPORTE is kept. Otherwise IMPORTEINFORME
                ' (IMPORTE times COTIZACION1) is divided by the report rate and rounded. Example:
                ' IMPORTE 100, COTIZACION1 5000, cotizacion "7000" and canDecimales 2 give 500000
                ' / 7000 = 71.43.
                If codMoneda = dr.Item("CODMONEDA") Then
                    row.Item("Numero4") = dr.Item("IMPORTE")
                Else
                    row.Item("Numero4") = Round(dr.Item("IMPORTEINFORME") / cotizacion, canDecimales)
                End If

                ' Numero5 carries MOVIMIENTO (1 income, 2 expense) into the detail row.
                row.Item("Numero5") = dr.Item("MOVIMIENTO")

                ds.Tables("Detalle").Rows.Add(row)

            End While

            ' The caja, date and turno values reach the report only through this header row. The
            ' SQL filters only through the condition strings.
            row = ds.Tables("Cabecera").NewRow()
            row.Item("Campo1") = empDescripcion
            row.Item("Campo2") = desdeFecha
            row.Item("Campo3") = hastaFecha
            row.Item("Campo4") = desdeCaja
            row.Item("Campo5") = hastaCaja
            row.Item("Campo6") = moneda
            row.Item("Campo7") = desturno1
            row.Item("Campo8") = desturno2
            row.Item("Numero2") = cotizacion
            ds.Tables("Cabecera").Rows.Add(row)

        Catch ex As Exception
            ' The error is shown to the user, and the DataSet is still returned with whatever rows
            ' were added before the failure.
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return ds

    End Function
    ''' <summary>
    ''' Lists sales in state 0 or 1, one Detalle row each, with the amount in the cash column
    ''' (Numero2) or the credit column (Numero3).
    ''' </summary>
    Public Function infControlFacturas(ByVal desdeSucursal As String, ByVal hastaSucursal As String, _
    ByVal desdeFecha As String, ByVal hastaFecha As String, _
    ByVal codMoneda As Long, ByVal moneda As String, ByVal cotizacion As String, _
    ByVal canDecimales As Integer, ByVal condiciones As String, ByVal resumen As Integer, ByVal caja As String, ByVal desdeTurno As String, ByVal hastaTurno As String, _
    ByVal numapertura As String) As DataSet

        ds.Clear()
        sql = ""
        ' OBSERVACION is 'ANULADO' for state 1, 'NO COBRADO' for cash sales absent from
        ' CAJAFACTURASCOBRADAS, and the client name otherwise. Because the WHEN clauses are
        ' checked in order, an annulled sale is never labelled as not collected. IMPORTE is exenta
        ' + gravada + IVA minus discount, e.g. 1000 + 2000 + 200 - 100 = 3100. condiciones must be
        ' empty or start with AND, and may use the aliases V, S, CL, TC, U, C, TU and CA.
        sql = "SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS SUCURSAL, " & vbCrLf & _
              "CONVERT(VARCHAR(10), V.FECHAVENTA, 103) AS FECHA, " & vbCrLf & _
              "RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, V.NUMVENTA AS NUMERO, " & vbCrLf & _
              "CASE " & vbCrLf & _
              "WHEN V.ESTADO = 1 THEN 'ANULADO' " & vbCrLf & _
              "WHEN V.CODVENTA NOT IN(SELECT CODVENTA FROM CAJAFACTURASCOBRADAS) AND V.MODALIDADPAGO = 0 THEN 'NO COBRADO' " & vbCrLf & _
              "ELSE RTRIM(CL.APELLIDO ) + ' ' + RTRIM(CL.NOMBRE) " & vbCrLf & _
              "END AS OBSERVACION, " & vbCrLf & _
              "CASE V.MODALIDADPAGO " & vbCrLf & _
              "WHEN 0 THEN 'CONTADO' " & vbCrLf & _
              "WHEN 1 THEN 'CREDITO' " & vbCrLf & _
              "END AS MODALIDADPAGO, " & vbCrLf & _
              "V.CODMONEDA, " & vbCrLf & _
              "(V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) AS IMPORTE, " & vbCrLf & _
              "((V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) * V.COTIZACION1) AS IMPORTEINFORME, " & vbCrLf & _
              "RTRIM(U.DESUSUARIO) AS DESUSUARIO, V.ESTADO " & vbCrLf & _
              "FROM VENTAS V " & vbCrLf & _
              "INNER JOIN SUCURSAL S ON S.CODSUCURSAL = V.CODSUCURSAL " & vbCrLf & _
              "INNER JOIN CLIENTES CL ON V.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
              "INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
              "INNER JOIN USUARIO U ON U.CODUSUARIO = V.CODUSUARIO AND U.CODEMPRESA = V.CODEMPRESA " & vbCrLf & _
              "INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf & _
              "INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf & _
              "LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA= V.NUMAPERTURA " & vbCrLf & _
              "WHERE (V.ESTADO = 0 OR V.ESTADO = 1)  AND V.CODSUCURSAL = S.CODSUCURSAL " & condiciones & _
              " " & vbCrLf & "ORDER BY NUMSUCURSAL, CAST(V.FECHAVENTA AS DATETIME), DESUSUARIO, NUMVENTA "


        Try

            ds.ReadXml(direccion)
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader()

            While (dr.Read())


                row = ds.Tables("Detalle").NewRow()
                row.Item("Campo1") = dr.Item("NUMSUCURSAL")
                row.Item("Campo2") = dr.Item("SUCURSAL")
                row.Item("Campo3") = dr.Item("FECHA")
                row.Item("Campo4") = dr.Item("OBSERVACION")
                row.Item("Campo5") = dr.Item("NUMCOMPROBANTE") + " - " + dr.Item("NUMERO")

                ' Only the column for the sale's payment form gets the amount, and the other is
                ' set to 0, so cash and credit totals stay separate. The currency conversion is
                ' the same as in the movements report.
                If dr.Item("MODALIDADPAGO") = "CONTADO" Then
                    If codMoneda = dr.Item("CODMONEDA") Then
                        row.Item("Numero2") = dr.Item("IMPORTE")
                    Else
                        row.Item("Numero2") = Round(dr.Item("IMPORTEINFORME") / cotizacion, canDecimales)
                    End If

                    row.Item("Numero3") = 0

                Else
                    row.Item("Numero2") = 0
                    If codMoneda = dr.Item("CODMONEDA") Then
                        row.Item("Numero3") = dr.Item("IMPORTE")
                    Else
                        row.Item("Numero3") = Round(dr.Item("IMPORTEINFORME") / cotizacion, canDecimales)
                    End If

                End If

                ' Annulled sales stay listed, but both amounts are forced to 0 after the branch
                ' above, so they add nothing to the totals.
                If dr.Item("ESTADO") = 1 Then
                    row.Item("Numero2") = 0
                    row.Item("Numero3") = 0
                End If


                row.Item("Campo6") = dr.Item("DESUSUARIO")
                ds.Tables("Detalle").Rows.Add(row)

            End While

            ' resumen goes into Numero3, and the caja, turno range and opening number go into
            ' Campo7 to Campo10. The company description, ranges, currency and rate fill the
            ' remaining fields.
            row = ds.Tables("Cabecera").NewRow()
            row.Item("Campo1") = empDescripcion
            row.Item("Campo2") = desdeSucursal
            row.Item("Campo3") = hastaSucursal
            row.Item("Campo4") = desdeFecha
            row.Item("Campo5") = hastaFecha
            row.Item("Campo6") = moneda
            row.Item("Numero2") = cotizacion
            row.Item("Numero3") = resumen
            row.Item("Campo7") = caja
            row.Item("Campo8") = desdeTurno
            row.Item("Campo9") = hastaTurno
            row.Item("Campo10") = numapertura
            ds.Tables("Cabecera").Rows.Add(row)

        Catch ex As Exception
            ' As in the movements report, the error goes to a message box and the partly filled
            ' DataSet is returned.
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return ds

    End Function

End Class
