Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports Funcion.Cadena
Imports TxtMoneda.Cls_Moneda
Imports BD

Partial Public Class Informes

#Region " Declaraciones "

#End Region


#Region " Informe de saldos de cajas "

    ''' <summary>
    ''' Builds the register balance report. The main query stacks four movement sets: manual incomes
    ''' (TIPOINGRESO 1), expenses (MOVIMIENTO 2), invoice payments split by payment form
    ''' (TIPOINGRESO 0 through CAJAFORMACOBRO), and change handed back, stored negated. Whenever the
    ''' closing number changes during reading, a second query on sqlc1 loads that closing's recorded
    ''' balances as SALDO REAL rows ahead of its movements. Amounts whose currency differs from
    ''' codMoneda are converted through IMPORTEINFORME divided by cotizacion.
    ''' </summary>
    Public Function infSaldoCaja(ByVal desdeCaja As String, ByVal hastaCaja As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desdeHora As String, ByVal hastaHora As String, ByVal hora As Boolean, ByVal codMoneda As Long, ByVal moneda As String, ByVal cotizacion As String, ByVal canDecimales As Integer, ByVal condiciones As String, ByVal NumTurnoDesde As String, ByVal NumturnoHasta As String, ByVal desturno1 As String, ByVal desturno2 As String, ByVal NUMAPERTURA As String) As DataSet
        ' Starts as Nothing, which Visual Basic compares like an empty string. The first row read
        ' therefore differs from it and runs the balance query for its closing.
        Dim numCierre As String
        ds.Clear()
        ' condiciones is pasted into all four WHERE clauses, so it must be empty or start with
        ' AND. It may only use the aliases present in every branch: C, M, CB, T, CC and CA. CI is
        ' absent from the expense branch, CE from the others, TF from the change branch, and TE
        ' from the invoice and change branches. IMPORTEINFORME in each branch is the amount times
        ' that row's COTIZACION1.
        sql = ""
        ' Instruccion sql para optener los datos de empresa
        sql = " SELECT MAX(CC.NUMCIERRE) AS NUMCIERRE, " & vbCrLf & _
        " CONVERT(VARCHAR, MAX(CA.FECAPERTURA), 103) + '  ' + CONVERT(VARCHAR(5), MAX(CA.FECGRA), 108) AS FECHAAPERTURA, " & vbCrLf & _
        " CONVERT(VARCHAR, MAX(CC.FECCIERRE), 103) + '  ' + CONVERT(VARCHAR(5), MAX(CC.FECGRA), 108) AS FECHACIERRE, " & vbCrLf & _
        " CAST(MAX(CC.FECAPERTURA) AS DATETIME) AS FECHAORDEN, " & vbCrLf & _
        " MAX(CAST(CI.FECGRA AS DATETIME)) AS HORAORDEN, " & vbCrLf & _
        " 1 AS MOVIMIENTO, " & vbCrLf & _
        " MAX(C.NUMCAJA) AS NUMCAJA, MAX(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & vbCrLf & _
        " MAX(RTRIM(TF.NUMFORCOBRO)) AS NUMFORCOBRO, MAX(RTRIM(TF.DESFORCOBRO)) AS DESFORCOBRO, " & vbCrLf & _
        " MAX(RTRIM(TE.NUMTIPOEGRESO)) AS TIPO , MAX(RTRIM(TE.DESTIPOEGRESO)) AS CONCEPTO, " & vbCrLf & _
        " MAX(CI.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, " & vbCrLf & _
        " SUM(CI.IMPORTE) AS IMPORTE, SUM(CI.IMPORTE * CI.COTIZACION1) AS IMPORTEINFORME, MAX(TE.PRIORIDAD) AS PRIORIDAD, " & vbCrLf & _
        " MAX(RTRIM(T.NUMTURNO)) AS NUMTURNO, MAX(RTRIM(T.DESTURNO)) AS DESTURNO, MAX(T.CODTURNO) AS CODTURNO, MAX(T.INDICE) AS INDICE " & vbCrLf & _
        " FROM CAJAINGRESOS CI INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & vbCrLf & _
        " INNER JOIN TIPOEGRESO TE ON CI.CODTIPOEGRESO = TE.CODTIPOEGRESO " & vbCrLf & _
        " INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA " & vbCrLf & _
        " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & vbCrLf & _
        " INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = CI.CODFORCOBRO " & vbCrLf & _
        " INNER JOIN TURNO T ON CI.CODTURNO = T.CODTURNO " & vbCrLf & _
        " INNER JOIN CAJACIERRE CC ON CC.NUMCIERRE = CI.NUMCIERRE " & vbCrLf & _
        " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA= CI.NUMAPERTURA " & vbCrLf & _
        " WHERE CI.TIPOINGRESO = 1 " & vbCrLf & _
        " AND CI.CODEMPRESA = " & empCodigo & " " & condiciones & " " & vbCrLf & _
        " GROUP BY CI.NUMCAJA, T.CODTURNO, CC.NUMCIERRE, CC.FECAPERTURA, CI.CODMONEDA, CI.CODFORCOBRO, CI.CODTIPOEGRESO " & vbCrLf & _
        vbCrLf & _
        " UNION ALL " & vbCrLf & _
        vbCrLf & _
        " /*EGRESOS*/ " & vbCrLf & _
        " SELECT MAX(CC.NUMCIERRE) AS NUMCIERRE, " & vbCrLf & _
        " CONVERT(VARCHAR, MAX(CA.FECAPERTURA), 103) + '  ' + CONVERT(VARCHAR(5), MAX(CA.FECGRA), 108) AS FECHAAPERTURA, " & vbCrLf & _
        " CONVERT(VARCHAR, MAX(CC.FECCIERRE), 103) + '  ' + CONVERT(VARCHAR(5), MAX(CC.FECGRA), 108) AS FECHACIERRE, " & vbCrLf & _
        " CAST(MAX(CC.FECAPERTURA) AS DATETIME) AS FECHAORDEN, " & vbCrLf & _
        " MAX(CAST(CE.FECGRA AS DATETIME)) AS HORAORDEN, " & vbCrLf & _
        " 2 AS MOVIMIENTO, " & vbCrLf & _
        " MAX(C.NUMCAJA) AS NUMCAJA, MAX(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & vbCrLf & _
        " MAX(RTRIM(TF.NUMFORCOBRO)) AS NUMFORCOBRO, MAX(RTRIM(TF.DESFORCOBRO)) AS DESFORCOBRO, " & vbCrLf & _
        " MAX(RTRIM(TE.NUMTIPOEGRESO)) AS TIPO, MAX(RTRIM(TE.DESTIPOEGRESO)) AS CONCEPTO, " & vbCrLf & _
        " MAX(CE.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, " & vbCrLf & _
        " SUM(CE.IMPORTE) AS IMPORTE, SUM(CE.IMPORTE * CE.COTIZACION1) AS IMPORTEINFORME, MAX(TE.PRIORIDAD) AS PRIORIDAD, " & vbCrLf & _
        " MAX(RTRIM(T.NUMTURNO)) AS NUMTURNO, MAX(RTRIM(T.DESTURNO)) AS DESTURNO, MAX(T.CODTURNO) AS CODTURNO, MAX(T.INDICE) AS INDICE " & vbCrLf & _
        " FROM CAJAEGRESOS CE INNER JOIN CAJA C ON CE.NUMCAJA = C.NUMCAJA " & vbCrLf & _
        " INNER JOIN TIPOEGRESO TE ON CE.CODTIPOEGRESO = TE.CODTIPOEGRESO " & vbCrLf & _
        " INNER JOIN MONEDA M ON CE.CODMONEDA = M.CODMONEDA " & vbCrLf & _
        " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & vbCrLf & _
        " INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = CE.CODFORCOBRO " & vbCrLf & _
        " INNER JOIN TURNO T ON CE.CODTURNO = T.CODTURNO " & vbCrLf & _
        " INNER JOIN CAJACIERRE CC ON CC.NUMCIERRE = CE.NUMCIERRE " & vbCrLf & _
        " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA= CE.NUMAPERTURA " & vbCrLf & _
        " WHERE CE.CODEMPRESA = " & empCodigo & " " & condiciones & " " & vbCrLf & _
        " GROUP BY CE.NUMCAJA, T.CODTURNO, CC.NUMCIERRE, CC.FECAPERTURA, CE.CODMONEDA, CE.CODFORCOBRO, CE.CODTIPOEGRESO " & vbCrLf & _
        vbCrLf & _
        " UNION ALL " & vbCrLf & _
        vbCrLf & _
        " /*FACTURAS COBRADAS*/ " & vbCrLf & _
        " SELECT MAX(CC.NUMCIERRE) AS NUMCIERRE, " & vbCrLf & _
        " CONVERT(VARCHAR, MAX(CA.FECAPERTURA), 103) + '  ' + CONVERT(VARCHAR(5), MAX(CA.FECGRA), 108) AS FECHAAPERTURA, " & vbCrLf & _
        " CONVERT(VARCHAR, MAX(CC.FECCIERRE), 103) + '  ' + CONVERT(VARCHAR(5), MAX(CC.FECGRA), 108) AS FECHACIERRE, " & vbCrLf & _
        " CAST(MAX(CC.FECAPERTURA) AS DATETIME) AS FECHAORDEN, " & vbCrLf & _
        " MAX(CAST(CI.FECGRA AS DATETIME)) AS HORAORDEN, " & vbCrLf & _
        " 1 AS MOVIMIENTO, " & vbCrLf & _
        " MAX(C.NUMCAJA) AS NUMCAJA, MAX(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & vbCrLf & _
        " MAX(RTRIM(TF.NUMFORCOBRO)) AS NUMFORCOBRO, MAX(RTRIM(TF.DESFORCOBRO)) AS DESFORCOBRO, " & vbCrLf & _
        " '' AS TIPO, MAX(RTRIM(TF.DESFORCOBRO) + ' POR FACTURAS CONTADO ') AS CONCEPTO, " & vbCrLf & _
        " MAX(CF.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, " & vbCrLf & _
        " SUM(CF.IMPORTE) AS IMPORTE, SUM(CF.IMPORTE * CF.COTIZACION1) AS IMPORTEINFORME, 0 AS PRIORIDAD, " & vbCrLf & _
        " MAX(RTRIM(T.NUMTURNO)) AS NUMTURNO, MAX(RTRIM(T.DESTURNO)) AS DESTURNO, MAX(T.CODTURNO) AS CODTURNO, MAX(T.INDICE) AS INDICE " & vbCrLf & _
        " FROM CAJAINGRESOS CI INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & vbCrLf & _
        " INNER JOIN CAJAFORMACOBRO CF ON CI.CODINGRESO = CF.CODINGRESO " & vbCrLf & _
        " INNER JOIN TIPOFORMACOBRO TF ON CF.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
        " INNER JOIN MONEDA M ON CF.CODMONEDA = M.CODMONEDA " & vbCrLf & _
        " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & vbCrLf & _
        " INNER JOIN TURNO T ON CI.CODTURNO = T.CODTURNO " & vbCrLf & _
        " INNER JOIN CAJACIERRE CC ON CC.NUMCIERRE = CI.NUMCIERRE " & vbCrLf & _
        " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA= CI.NUMAPERTURA " & vbCrLf & _
        " WHERE CI.TIPOINGRESO = 0 " & vbCrLf & _
        " AND CI.CODEMPRESA = " & empCodigo & " " & condiciones & " " & vbCrLf & _
        " GROUP BY CI.NUMCAJA, T.CODTURNO, CC.NUMCIERRE, CC.FECAPERTURA, CF.CODMONEDA, CF.CODFORCOBRO " & vbCrLf & _
        vbCrLf & _
        " UNION ALL " & vbCrLf & _
        vbCrLf & _
        " /*VUELTO*/ " & vbCrLf & _
        " SELECT MAX(CC.NUMCIERRE) AS NUMCIERRE, " & vbCrLf & _
        " CONVERT(VARCHAR, MAX(CA.FECAPERTURA), 103) + ' ' + CONVERT(VARCHAR(5), MAX(CA.FECGRA), 108) AS FECHAAPERTURA, " & vbCrLf & _
        " CONVERT(VARCHAR, MAX(CC.FECCIERRE), 103) + ' ' + CONVERT(VARCHAR(5), MAX(CC.FECGRA), 108) AS FECHACIERRE, " & vbCrLf & _
        " CAST(MAX(CC.FECAPERTURA) AS DATETIME) AS FECHAORDEN, " & vbCrLf & _
        " MAX(CAST(CI.FECGRA AS DATETIME)) AS HORAORDEN, " & vbCrLf & _
        " 1 AS MOVIMIENTO, " & vbCrLf & _
        " MAX(C.NUMCAJA) AS NUMCAJA, MAX(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & vbCrLf & _
        " 'EFE' AS NUMFORCOBRO, 'EFECTIVO' AS DESFORCOBRO, " & vbCrLf & _
        " '' AS TIPO, 'VUELTO' AS CONCEPTO, " & vbCrLf & _
        " MAX(CI.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, " & vbCrLf & _
        " SUM(CI.VUELTO) * -1 AS IMPORTE, " & vbCrLf & _
        " SUM(CI.VUELTO * CI.COTIZACION1) * -1 AS IMPORTEINFORME, 0 AS PRIORIDAD, " & vbCrLf & _
        " MAX(RTRIM(T.NUMTURNO)) AS NUMTURNO, MAX(RTRIM(T.DESTURNO)) AS DESTURNO, MAX(T.CODTURNO) AS CODTURNO, MAX(T.INDICE) AS INDICE " & vbCrLf & _
        " FROM CAJAINGRESOS CI INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & vbCrLf & _
        " INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA " & vbCrLf & _
        " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & vbCrLf & _
        " INNER JOIN TURNO T ON CI.CODTURNO = T.CODTURNO " & vbCrLf & _
        " INNER JOIN CAJACIERRE CC ON CC.NUMCIERRE = CI.NUMCIERRE " & vbCrLf & _
        " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA= CI.NUMAPERTURA " & vbCrLf & _
        " WHERE CI.TIPOINGRESO = 0 " & vbCrLf & _
        " AND CI.CODEMPRESA = " & empCodigo & " " & condiciones & " " & vbCrLf & _
        " GROUP BY CI.NUMCAJA, T.CODTURNO, CC.NUMCIERRE, CC.FECAPERTURA, CI.CODMONEDA " & vbCrLf & _
        " ORDER BY CAJA, INDICE, NUMCIERRE, FECHAORDEN, DESMONEDA, NUMFORCOBRO "
        ' The schema read, both connections and every row sit in one Try. Any failure ends the
        ' report early, and the Finally closes both connections.
        Try
            ' Leemos datos del XML del esquema usado para este reporte
            ds.ReadXml(direccion)
            ' Abrimos la conexion y creamos el comando
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            ' The ORDER BY sorts by register text, shift INDICE and then closing. The change check
            ' below relies on each closing's rows arriving one after another; if another closing
            ' interrupts them, that closing's balance rows are added a second time.
            cmd.CommandText = sql
            ' Ejecutamos la instruccion con el objeto dr
            dr = cmd.ExecuteReader
            ' Leemos los items retornados por la instruccion

            While dr.Read

                ' Averigua si el parametro Numero de cierre ha cambiado
                If numCierre <> CStr(dr("NUMCIERRE")) Then

                    ' Remembered before the inner query runs, so later rows of the same closing
                    ' skip it.
                    numCierre = CStr(dr("NUMCIERRE"))
                    sql = ""
                    ' Reads the recorded balance per currency and payment form of this closing.
                    ' Because of the inner join to TURNO, a closing whose CODTURNO matches no
                    ' shift produces no SALDO REAL rows.
                    sql = "SELECT CS.SALDOCIERRE AS IMPORTE, " & vbCrLf & _
                    "(CS.SALDOCIERRE * CS.COTIZACION1) AS IMPORTEINFORME, " & vbCrLf & _
                    "CS.CODMONEDA AS CODMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & vbCrLf & _
                    "RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO, RTRIM(TF.DESFORCOBRO) AS DESFORCOBRO " & vbCrLf & _
                    "FROM CAJACIERRE CCI INNER JOIN CAJASALDO CS ON CCI.NUMCIERRE = CS.NUMCIERRE " & vbCrLf & _
                    "INNER JOIN MONEDA M ON CS.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                    "INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = CS.CODFORCOBRO " & vbCrLf & _
                    "INNER JOIN TURNO T ON CCI.CODTURNO = T.CODTURNO " & vbCrLf & _
                    "WHERE CCI.NUMCIERRE = " & dr("NUMCIERRE")
                    ' Abrimos la conexion y creamos el comando
                    ser.Abrir(sqlc1)
                    ' A second connection and command are needed because the main reader still
                    ' holds sqlc. An ADO.NET connection carries one open reader at a time unless
                    ' multiple active result sets are enabled.
                    cmd1.Connection = sqlc1
                    cmd1.CommandText = sql
                    ' Ejecutamos la instruccion con el objeto dr
                    dr1 = cmd1.ExecuteReader
                    ' Leemos los items retornados por la instruccion

                    While dr1.Read

                        ' Buscamos en el DataSete la primera tabla
                        row = ds.Tables("Detalle").NewRow

                        ' Colocamos los campos del 1 al 4 que se iguales en la cabecera y el detalle
                        row.Item("Campo1") = dr("NUMCIERRE")
                        row.Item("Campo8") = dr("FECHAAPERTURA")
                        row.Item("Campo9") = dr("FECHACIERRE")
                        row.Item("Campo2") = dr("CAJA")
                        row.Item("Campo4") = dr1("DESMONEDA")
                        row.Item("Campo5") = dr1("DESFORCOBRO")
                        ' Closing, dates, register and shift come from the current main row, while
                        ' currency and form come from the balance row. Campo3, which holds the
                        ' concept on movement rows, is fixed here as the label for these balance
                        ' lines.
                        row.Item("Campo3") = "SALDO REAL"
                        row.Item("Campo6") = dr("NUMTURNO")
                        row.Item("Campo7") = dr("DESTURNO")

                        ' Colocamos el campo numerico 1 que es el importe 1
                        row.Item("Numero1") = dr1("IMPORTE")
                        ' Dependiendo de la moneda en la que esta asi lo redondea
                        If codMoneda = dr1("CODMONEDA") Then
                            row.Item("Numero2") = dr1("IMPORTE")
                        Else
                            ' Worked example: IMPORTEINFORME 365000 with cotizacion "7300" gives
                            ' 50, rounded to canDecimales places. cotizacion arrives as a string
                            ' and is converted at the division. A balance already in codMoneda is
                            ' copied without conversion or rounding.
                            row.Item("Numero2") = Math.Round(dr1("IMPORTEINFORME") / cotizacion, canDecimales)
                        End If

                        ' Colocamos la prioridad para identificar el importe mayor y columna donde ir
                        row.Item("Numero5") = 0

                        ' Balance rows never assign Numero3 or Numero4, so those columns keep
                        ' whatever default the schema gives them.
                        ds.Tables("Detalle").Rows.Add(row)

                    End While
                    ' Both are released here, and sqlc1 is opened again at the next change of
                    ' closing.
                    sqlc1.Close()
                    dr1.Close()

                End If

                ' Buscamos en el DataSete la primera tabla
                row = ds.Tables("Detalle").NewRow

                ' Colocamos los campos del 1 al 4 que se iguales en la cabecera y el detalle
                row.Item("Campo1") = dr("NUMCIERRE")
                row.Item("Campo8") = dr("FECHAAPERTURA")
                row.Item("Campo9") = dr("FECHACIERRE")
                row.Item("Campo2") = dr("CAJA")
                row.Item("Campo4") = dr("DESMONEDA")
                row.Item("Campo5") = dr("DESFORCOBRO")
                ' The concept is the expense-type description for incomes and expenses, the form
                ' description followed by POR FACTURAS CONTADO for invoice payments, or VUELTO for
                ' change.
                row.Item("Campo3") = dr("CONCEPTO")
                row.Item("Campo6") = dr("NUMTURNO")
                row.Item("Campo7") = dr("DESTURNO")

                ' Colocamos el campo numerico 1 que es el importe 1
                If Not dr("MOVIMIENTO") = 2 Then
                    row.Item("Numero1") = dr("IMPORTE")
                    ' Dependiendo de la moneda en la que esta asi lo redondea
                    If codMoneda = dr("CODMONEDA") Then
                        row.Item("Numero2") = dr("IMPORTE")
                    Else
                        ' Same conversion as for balances: an amount of 50 at COTIZACION1 7300
                        ' gives IMPORTEINFORME 365000, and with cotizacion 7300 Numero2 becomes
                        ' 50.
                        row.Item("Numero2") = Math.Round(dr("IMPORTEINFORME") / cotizacion, canDecimales)
                    End If
                    row.Item("Numero3") = 0
                    row.Item("Numero4") = 0

                Else
                    row.Item("Numero1") = 0
                    row.Item("Numero2") = 0
                    row.Item("Numero3") = dr("IMPORTE")

                    ' Dependiendo de la moneda en la que esta asi lo redondea
                    If codMoneda = dr("CODMONEDA") Then
                        row.Item("Numero4") = dr("IMPORTE")
                    Else
                        ' Expenses are converted the same way, into Numero4.
                        row.Item("Numero4") = Math.Round(dr("IMPORTEINFORME") / cotizacion, canDecimales)
                    End If

                End If

                ' Colocamos la prioridad para identificar el importe mayor y columna donde ir
                row.Item("Numero5") = dr("PRIORIDAD")

                ds.Tables("Detalle").Rows.Add(row)

            End While

            ' Buscamos en el DataSete la primera tabla
            row = ds.Tables("Cabecera").NewRow
            ' Colocamos los campos del 1 al 10 que se iguales en la cabecera y el detalle
            row.Item("Campo1") = empDescripcion
            ' The header is added once, after all detail rows. It holds the company description
            ' and the caller's filter texts exactly as given.
            row.Item("Campo2") = desdeFecha
            row.Item("Campo3") = hastaFecha
            row.Item("Campo4") = desdeCaja
            row.Item("Campo5") = hastaCaja
            row.Item("Campo9") = desturno1
            row.Item("Campo10") = desturno2
            row.Item("Campo11") = NUMAPERTURA
            row.Item("Campo6") = moneda
            ' Records the same divisor applied to converted amounts above.
            row.Item("Numero2") = cotizacion

            ds.Tables("Cabecera").Rows.Add(row)

        Catch ex As Exception
            ' Errors are shown and swallowed. The caller gets the data set with the rows added up
            ' to the failure and no Cabecera row.
            MsgBox(ex.ToString)

        Finally
            ser.Cerrar(sqlc)
            ' Cerrar is called on sqlc1 even when no row ever ran the balance query.
            ser.Cerrar(sqlc1)

        End Try

        ' Returns ds itself, the object emptied at the start of the next report call.
        Return ds
        ' Retornamos un DataSet

    End Function


#End Region

End Class
