Imports System.Data.SqlClient

Partial Public Class Informes

    ''' <summary>
    ''' Returns ds with one Detalle row per zone of the current company (zone code, zone description
    ''' and city description) and one Cabecera row holding the company description.
    ''' </summary>
    Public Function infZona(ByVal tipo As Byte) As System.Data.DataSet
        ds.Clear()
        sql = ""

        ' NUMERO and CIUDAD are the zone and city codes padded with leading zeros to five
        ' characters and serve only as sort keys. A code longer than five characters gives
        ' REPLICATE a negative count, which returns NULL in SQL Server. The ORDER BY keys are
        ' appended below.
        sql = "SELECT " & _
              "REPLICATE('0',5-LEN(RTRIM(Z.NUMZONA)))+LTRIM(RTRIM(Z.NUMZONA)) AS NUMERO, " & _
              "RTRIM(Z.NUMZONA) AS CODIGO, " & _
              "RTRIM(Z.DESZONA) AS DESCRIPCION, " & _
              "REPLICATE('0',5-LEN(RTRIM(C.NUMCIUDAD)))+LTRIM(RTRIM(C.NUMCIUDAD)) AS CIUDAD, " & _
              "RTRIM(C.NUMCIUDAD) AS CODIGOCIUDAD, " & _
              "RTRIM(C.DESCIUDAD) AS DESCIUDAD " & _
              "FROM ZONA Z INNER JOIN CIUDAD C ON Z.CODCIUDAD = C.CODCIUDAD " & _
              "WHERE Z.CODEMPRESA = " & empCodigo & _
              " ORDER BY "

        ' When tipo is 1, rows sort by the padded city and zone codes, so '2' ('00002') comes
        ' before '10' ('00010'). Any other value sorts by the raw text, where '10' comes before
        ' '2'.
        If tipo = 1 Then
            sql = sql & " CIUDAD, NUMERO"
        Else
            sql = sql & " CODIGOCIUDAD, CODIGO"
        End If

        Try
            ' As in the other reports here, direccion is read into ds after the Clear and must
            ' supply the Detalle and Cabecera tables filled below.
            ds.ReadXml(direccion)
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            Do While dr.Read
                row = ds.Tables("Detalle").NewRow
                row.Item("Campo1") = dr.Item("CODIGO")
                row.Item("Campo3") = dr.Item("DESCIUDAD")
                row.Item("Campo2") = dr.Item("DESCRIPCION")
                ds.Tables("Detalle").Rows.Add(row)
            Loop

            row = ds.Tables("Cabecera").NewRow
            row.Item("Campo1") = empDescripcion
            ds.Tables("Cabecera").Rows.Add(row)
        Catch ex As Exception
            ' Errors are shown with the full exception text and swallowed, so ds is returned with
            ' whatever rows were already added. The Finally passes sqlc to ser.Cerrar either way.
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return ds

    End Function

    ''' <summary>
    ''' Lists the company's voucher types, each with one mark column per module and its linked
    ''' ledger account.
    ''' </summary>
    Public Function infTipoComprobante(ByVal tipo As Byte) As DataSet
        ds.Clear()
        sql = ""
        ' Each flag column shows X for 1 and a blank for 0. The CASE has no ELSE, so any other
        ' value, including NULL, comes back as NULL. The left join keeps voucher types without an
        ' account, and ISNULL turns their absent account number and description into a single
        ' space.
        sql = " SELECT REPLICATE('0',5-LEN(RTRIM(NUMTIPOCOMPRO)))+LTRIM(RTRIM(NUMTIPOCOMPRO)) AS NUMERO, " & _
              "RTRIM(TC.NUMTIPOCOMPRO) AS CODIGO, " & _
              "RTRIM(TC.DESCOMPROBANTE) AS DESCRIPCION, " & _
              " 'COMPRAS' = " & _
              " CASE " & _
              " WHEN TC.COMPRAS = 1 THEN 'X' " & _
              " WHEN TC.COMPRAS = 0 THEN ' ' " & _
              " END, " & _
              " 'VENTAS' = " & _
              " CASE " & _
              " WHEN TC.VENTAS = 1 THEN 'X' " & _
              " WHEN TC.VENTAS = 0 THEN ' ' " & _
              " END, " & _
              " 'COBROS' = " & _
              " CASE " & _
              " WHEN TC.COBROS = 1 THEN 'X' " & _
              " WHEN TC.COBROS = 0 THEN ' ' " & _
              " END, " & _
              " 'PAGOS' = " & _
              " CASE " & _
              " WHEN TC.PAGOS = 1 THEN 'X' " & _
              " WHEN TC.PAGOS = 0 THEN ' ' " & _
              " END, " & _
              " 'INVENTARIO' = " & _
              " CASE " & _
              " WHEN TC.INVENTARIO = 1 THEN 'X' " & _
              " WHEN TC.INVENTARIO = 0 THEN ' ' " & _
              " END, " & _
              " 'NCREDITO' = " & _
              " CASE " & _
              " WHEN TC.NCREDITO = 1 THEN 'X' " & _
              " WHEN TC.NCREDITO = 0 THEN ' ' " & _
              " END, " & _
              " 'NDEBITO' = " & _
              " CASE " & _
              " WHEN TC.NDEBITO = 1 THEN 'X' " & _
              " WHEN TC.NDEBITO = 0 THEN ' ' " & _
              " END, " & _
              " 'OTROS' = " & _
              " CASE " & _
              " WHEN TC.OTROS = 1 THEN 'X' " & _
              " WHEN TC.OTROS = 0 THEN ' ' " & _
              " END, " & _
              " ISNULL(RTRIM(PC.NUMPLANCUENTA),' ') AS CUENTA, " & _
              " ISNULL(RTRIM(PC.DESPLANCUENTA), ' ') AS DESCUENTA " & _
              " FROM TIPOCOMPROBANTE TC  LEFT OUTER JOIN PLANCUENTAS PC ON PC.CODPLANCUENTA = TC.CODPLANCUENTA " & _
              " WHERE TC.CODEMPRESA = " & empCodigo & " " & _
              " ORDER BY "

        ' When tipo is 1, rows sort by the zero-padded code NUMERO; any other value sorts by the
        ' raw code text, with the same effect on numeric codes as in infZona.
        If tipo = 1 Then
            sql = sql & " NUMERO"
        Else
            sql = sql & " CODIGO"
        End If

        Try
            ds.ReadXml(direccion)
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader

            ' The mark and account columns go to Campo3 and Campo6 through Campo14; Campo4 and
            ' Campo5 are not assigned here.
            Do While dr.Read
                row = ds.Tables("Detalle").NewRow
                row.Item("Campo1") = dr.Item("CODIGO")
                row.Item("Campo2") = dr.Item("DESCRIPCION")
                row.Item("Campo3") = dr.Item("COMPRAS")
                row.Item("Campo6") = dr.Item("VENTAS")
                row.Item("Campo7") = dr.Item("COBROS")
                row.Item("Campo8") = dr.Item("PAGOS")
                row.Item("Campo9") = dr.Item("INVENTARIO")
                row.Item("Campo10") = dr.Item("NCREDITO")
                row.Item("Campo11") = dr.Item("NDEBITO")
                row.Item("Campo12") = dr.Item("OTROS")
                row.Item("Campo13") = dr.Item("CUENTA")
                row.Item("Campo14") = dr.Item("DESCUENTA")
                ds.Tables("Detalle").Rows.Add(row)
            Loop

            row = ds.Tables("Cabecera").NewRow
            row.Item("Campo1") = empDescripcion
            ds.Tables("Cabecera").Rows.Add(row)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return ds
    End Function



    ''' <summary>
    ''' Lists exchange rates for the company's currencies, ordered by the zero-padded currency
    ''' number and then by movement date.
    ''' </summary>
    Public Function InfRangoMonedaCotizacion( _
    ByVal desdeMoneda As String, _
    ByVal hastaMoneda As String, _
    ByVal desdeFecha As String, _
    ByVal hastaFecha As String, _
    ByVal condicion As String) As DataSet

        ds.Clear()
        sql = ""

        ' condicion is inserted inside the join's ON clause after the company filter, so it must
        ' be empty or begin with AND. It must also end with a space, because ORDER BY follows with
        ' none. Since this is an inner join, it filters the same way a WHERE would. Rows sort by
        ' FECHAMOVIMIENTO rather than the dd/mm/yyyy text FECHA, because that text would order by
        ' day before month.
        sql = "SELECT " & _
        "REPLICATE('0',5-LEN(RTRIM(M.NUMMONEDA)))+LTRIM(RTRIM(M.NUMMONEDA)) AS NUMERO, " & _
        "RTRIM(M.NUMMONEDA)AS CODIGO, " & _
        "RTRIM(M.DESMONEDA) AS DESCRIPCION, " & _
        "C.FACTORCOBRO AS COMPRA, " & _
        "C.FACTORVENTA AS VENTA, " & _
        "CONVERT(VARCHAR (10), C.FECHAMOVIMIENTO, 103) AS FECHA " & _
        "FROM MONEDA M INNER JOIN COTIZACION C ON C.CODMONEDA = M.CODMONEDA AND " & _
        "C.CODEMPRESA = " & empCodigo & " " & _
        condicion & _
        "ORDER BY NUMERO, C.FECHAMOVIMIENTO"

        Try
            ds.ReadXml(direccion)
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader

            Do While dr.Read
                row = ds.Tables("Detalle").NewRow
                row.Item("Campo1") = dr.Item("CODIGO")
                row.Item("Campo2") = dr.Item("DESCRIPCION")
                row.Item("Campo3") = dr.Item("FECHA")
                row.Item("Numero1") = dr.Item("COMPRA")
                row.Item("Numero2") = dr.Item("VENTA")
                ds.Tables("Detalle").Rows.Add(row)
            Loop

            ' The range arguments are only printed in the header; the rows were filtered through
            ' condicion alone.
            row = ds.Tables("Cabecera").NewRow
            row.Item("Campo1") = empDescripcion
            row.Item("Campo2") = desdeMoneda
            row.Item("Campo3") = hastaMoneda
            row.Item("Campo4") = desdeFecha
            row.Item("Campo5") = hastaFecha
            ds.Tables("Cabecera").Rows.Add(row)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return ds

    End Function

    ''' <summary>
    ''' Builds the cash-desk summary of counter collections. Each CAJAFORMACOBRO payment line of an
    ''' entry becomes one Detalle row, and each entry that gave change adds a negative EFECTIVO row.
    ''' For example, a 100 cash payment with 20 change shows +100 and -20, netting 80 in cash.
    ''' </summary>
    Public Function infResumenCobroContado(ByVal desdeCaja As String, _
    ByVal hastaCaja As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal codMoneda As Long, _
    ByVal moneda As String, ByVal cotizacion As String, ByVal canDecimales As Integer, _
    ByVal condiciones As String, ByVal resumen As Byte, ByVal NumTurnoDesde As String, _
    ByVal NumturnoHasta As String, ByVal desturno1 As String, ByVal desturno2 As String, ByVal NUMAPERTURA As String) As DataSet

        ds.Clear()
        sql = ""

        ' condiciones is appended to both halves of the UNION, so it must begin with AND and may
        ' only use aliases both halves share: CI, C, CB, TU, M and CA. CF, TF, CJ and T exist only
        ' in the first half. A card payment with no matching card rows shows --- and SIN DATOS;
        ' other forms of payment get empty card columns. Change rows use the entry's own currency
        ' and COTIZACION1.
        sql = " SELECT CONVERT(VARCHAR, CI.FECINGRESO, 103) AS FECHA, " & _
             " C.NUMCAJA AS NUMCAJA, " & _
             "(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
             " CI.FECINGRESO AS FECINGRESO, " & _
             " RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO, RTRIM(TF.DESFORCOBRO) AS CONCEPTO, " & _
             " M.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
             " CF.IMPORTE, (CF.IMPORTE * CF.COTIZACION1) AS IMPORTEINFORME, " & _
             " ISNULL(RTRIM(T.NUMTIPOTARJE), (CASE WHEN TF.NUMFORCOBRO = 'TAR' THEN '---' ELSE '' END)) AS NUMTARJETA, " & _
             "ISNULL(RTRIM(DESTARJETA), (CASE WHEN NUMFORCOBRO = 'TAR' THEN 'SIN DATOS' ELSE '' END)) AS TARJETA, " & _
             " RTRIM(TU.NUMTURNO) AS NUMTURNO, RTRIM(TU.DESTURNO) AS DESTURNO, TU.CODTURNO AS CODTURNO " & _
             " FROM CAJAINGRESOS CI INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & _
             " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
             " INNER JOIN CAJAFORMACOBRO CF ON CI.CODINGRESO = CF.CODINGRESO " & _
             " INNER JOIN TIPOFORMACOBRO TF ON CF.CODFORCOBRO = TF.CODFORCOBRO " & _
             " INNER JOIN MONEDA M ON CF.CODMONEDA = M.CODMONEDA " & _
             " INNER JOIN TURNO TU ON CI.CODTURNO = TU.CODTURNO " & _
             " LEFT OUTER JOIN CAJATARJETAS CJ ON CF.CODFORMACOBRO = CJ.CODFORMACOBRO AND CF.CODINGRESO = CJ.CODINGRESO " & _
             " LEFT OUTER JOIN TIPOTARJETA T ON CJ.CODTARJETA = T.CODTARJETA " & _
             " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA= CI.NUMAPERTURA " & _
             " WHERE CI.CODEMPRESA = " & empCodigo & " " & condiciones & _
             "  UNION ALL " & _
             " SELECT CONVERT(VARCHAR, CI.FECINGRESO, 103) AS FECHA, " & _
             " C.NUMCAJA AS NUMCAJA, " & _
             "(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
             " CI.FECINGRESO AS FECINGRESO, " & _
             " 'EFE' NUMFORCOBRO, 'EFECTIVO' AS CONCEPTO, " & _
             " M.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
             " -1 * CI.VUELTO AS IMPORTE, -1 * (CI.VUELTO * CI.COTIZACION1) AS IMPORTEINFORME, " & _
             " '' AS NUMTARJETA, '' AS TARJETA, RTRIM(TU.NUMTURNO) AS NUMTURNO, RTRIM(TU.DESTURNO) AS DESTURNO, TU.CODTURNO AS CODTURNO " & _
             " FROM CAJAINGRESOS CI INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & _
             " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
             " INNER JOIN TURNO TU ON CI.CODTURNO = TU.CODTURNO " & _
             " INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA " & _
             " LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA= CI.NUMAPERTURA " & _
             " WHERE CI.CODEMPRESA = " & empCodigo & " " & condiciones & _
             "  AND CI.VUELTO IS NOT NULL " & _
             " AND CI.VUELTO > 0 "


        ' When resumen is 0, rows are ordered by entry date first. Any other value drops the date,
        ' so each caja's turnos and concepts collect across the whole range. FECINGRESO is the
        ' datetime, so dates sort chronologically rather than as text.
        If resumen = 0 Then
            sql = sql & " ORDER BY FECINGRESO, NUMCAJA, CODTURNO, CONCEPTO, NUMMONEDA, TARJETA "
        Else
            sql = sql & " ORDER BY NUMCAJA, CODTURNO, CONCEPTO, NUMMONEDA, TARJETA "
        End If

        Try
            ds.ReadXml(direccion)
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader

            Do While dr.Read
                row = ds.Tables("Detalle").NewRow
                row.Item("Campo1") = dr.Item("FECHA")
                row.Item("Campo2") = dr.Item("CAJA")
                row.Item("Campo3") = dr.Item("NUMFORCOBRO")
                row.Item("Campo4") = dr.Item("CONCEPTO")

                ' An empty TARJETA marks a line that is not a card payment, and it shows its
                ' currency. Anything else, including SIN DATOS, shows the card columns and sets
                ' Campo7 to TAR.
                If dr.Item("TARJETA") = "" Then
                    row.Item("Campo5") = dr.Item("NUMMONEDA")
                    row.Item("Campo6") = dr.Item("DESMONEDA")
                    row.Item("Campo7") = ""
                Else
                    row.Item("Campo5") = dr.Item("NUMTARJETA")
                    row.Item("Campo6") = dr.Item("TARJETA")
                    row.Item("Campo7") = "TAR"
                End If

                row.Item("Numero1") = dr.Item("IMPORTE")

                ' Numero1 always keeps the original amount. Lines already in the report currency
                ' copy it to Numero2. For other lines, IMPORTEINFORME (amount times COTIZACION1)
                ' is divided by cotizacion, which arrives as text, and rounded to canDecimales:
                ' for example, 750,000 / "7500" with 2 decimals gives 100.00.
                If codMoneda = dr.Item("CODMONEDA") Then
                    row.Item("Numero2") = dr.Item("IMPORTE")
                Else
                    row.Item("Numero2") = Math.Round((dr.Item("IMPORTEINFORME") / cotizacion), canDecimales)
                End If

                ' A form of payment whose number starts with NC is flagged in Campo10; every other
                ' line gets an empty flag.
                If dr.Item("NUMFORCOBRO").ToString().StartsWith("NC") Then
                    row.Item("Campo10") = "NC"
                Else
                    row.Item("Campo10") = ""
                End If

                row.Item("Campo11") = dr.Item("NUMTURNO")
                row.Item("Campo12") = dr.Item("DESTURNO")

                ds.Tables("Detalle").Rows.Add(row)
            Loop
            ' The header repeats the date and caja ranges, currency name, rate, turno descriptions
            ' and opening number as received; filtering happened only through condiciones.
            row = ds.Tables("Cabecera").NewRow
            row.Item("Campo1") = empDescripcion
            row.Item("Campo2") = desdeFecha
            row.Item("Campo3") = hastaFecha
            row.Item("Campo4") = desdeCaja
            row.Item("Campo5") = hastaCaja
            row.Item("Campo6") = moneda
            row.Item("Numero2") = cotizacion
            row.Item("Campo7") = desturno1
            row.Item("Campo8") = desturno2
            row.Item("Campo9") = NUMAPERTURA

            ds.Tables("Cabecera").Rows.Add(row)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ' dr is closed only when it is set. sqlc then goes to ser.Cerrar, whether the report
            ' finished or failed.
            If Not dr Is Nothing Then
                dr.Close()
            End If
            ser.Cerrar(sqlc)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Builds, for each date, caja and currency, four sections: 1 is collections from
    ''' CAJAFORMACOBRO, 2 is entries with TIPOINGRESO 1, 3 is expenses from CAJAEGRESOS, and 4 is
    ''' change given. Expenses and change are negated so the sections add up. For example, 500
    ''' collected, 50 other income, 30 paid out and 10 change give rows of 500, 50, -30 and -10, a
    ''' net of 510.
    ''' </summary>
    Public Function infComposicionMoneda(ByVal desdeCaja As String, _
    ByVal hastaCaja As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal codMoneda As Long, _
    ByVal moneda As String, ByVal cotizacion As String, ByVal canDecimales As Integer, _
    ByVal condicionesIngreso As String, ByVal condicionesEgreso As String) As DataSet


        ds.Clear()
        sql = ""

        ' condicionesIngreso filters sections 1, 2 and 4 on alias CI. Section 3 reads CAJAEGRESOS
        ' as CE and takes condicionesEgreso instead, and both strings must be empty or start with
        ' AND. Each section groups by the exact date value, caja and currency. The final ORDER BY
        ' applies to the whole union and puts the sections in ORDEN order under each date, caja
        ' and currency number.
        sql = " /*COBRO DE FACTURAS CONTADO*/ " & _
              " SELECT 1 AS ORDEN, 'COBRO DE FACTURAS CONTADO' AS TITULO, " & _
              " CONVERT(VARCHAR, MAX(CI.FECINGRESO), 103) AS FECHA, MAX(CI.FECINGRESO) AS FECHAORDEN, " & _
              " MAX(C.NUMCAJA) AS NUMCAJA, MAX(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
              " MAX(M.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, " & _
              " SUM(CF.IMPORTE) AS IMPORTE, SUM(CF.IMPORTE * CF.COTIZACION1) AS IMPORTEINFORME " & _
              " FROM CAJAINGRESOS CI INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & _
              " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
              " INNER JOIN CAJAFORMACOBRO CF ON CI.CODINGRESO = CF.CODINGRESO " & _
              " INNER JOIN MONEDA M ON CF.CODMONEDA = M.CODMONEDA " & _
              " WHERE CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & _
              " GROUP BY CI.FECINGRESO, C.NUMCAJA, M.CODMONEDA " & _
              " UNION ALL " & _
              " /*INGRESOS*/ " & _
              " SELECT 2 AS ORDEN, 'INGRESOS' AS TITULO, " & _
              " CONVERT(VARCHAR, MAX(CI.FECINGRESO), 103) AS FECHA, MAX(CI.FECINGRESO) AS FECHAORDEN, " & _
              " MAX(C.NUMCAJA) AS NUMCAJA, MAX(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
              " MAX(M.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, " & _
              " SUM(CI.IMPORTE) AS IMPORTE, SUM(CI.IMPORTE * CI.COTIZACION1) AS IMPORTEINFORME " & _
              " FROM CAJAINGRESOS CI INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & _
              " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
              " INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA " & _
              " WHERE CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & _
              " AND CI.TIPOINGRESO = 1 " & _
              " GROUP BY CI.FECINGRESO, C.NUMCAJA, M.CODMONEDA " & _
              " UNION ALL " & _
              " /*EGRESOS*/ " & _
              " SELECT 3 AS ORDEN, 'EGRESOS' AS TITULO, " & _
              " CONVERT(VARCHAR, MAX(CE.FECHAMOVIMIENTO), 103) AS FECHA, MAX(CE.FECHAMOVIMIENTO) AS FECHAORDEN, " & _
              " MAX(C.NUMCAJA) AS NUMCAJA, MAX(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
              " MAX(M.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, " & _
              " SUM(-1 * CE.IMPORTE) AS IMPORTE, SUM(-1 * (CE.IMPORTE * CE.COTIZACION1)) AS IMPORTEINFORME " & _
              " FROM CAJAEGRESOS CE INNER JOIN CAJA C ON CE.NUMCAJA = C.NUMCAJA " & _
              " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
              " INNER JOIN MONEDA M ON CE.CODMONEDA = M.CODMONEDA " & _
              " WHERE CE.CODEMPRESA = " & empCodigo & " " & condicionesEgreso & _
              " GROUP BY CE.FECHAMOVIMIENTO, C.NUMCAJA, M.CODMONEDA " & _
              " UNION ALL " & _
              " /*VUELTO*/ " & _
              " SELECT 4 AS ORDEN, 'VUELTO' AS TITULO, " & _
              " CONVERT(VARCHAR, MAX(CI.FECINGRESO), 103) AS FECHA, MAX(CI.FECINGRESO) AS FECHAORDEN, " & _
              " MAX(C.NUMCAJA) AS NUMCAJA, MAX(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " & _
              " MAX(M.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, " & _
              " SUM(-1 * CI.VUELTO) AS IMPORTE, SUM(-1 * (CI.VUELTO * CI.COTIZACION1)) AS IMPORTEINFORME " & _
              " FROM CAJAINGRESOS CI INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & _
              " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
              " INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA " & _
              " WHERE CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & _
              " AND CI.VUELTO IS NOT NULL " & _
              " AND CI.VUELTO > 0 " & _
              " GROUP BY CI.FECINGRESO, C.NUMCAJA, M.CODMONEDA " & _
              " ORDER BY FECHAORDEN, NUMCAJA, NUMMONEDA, ORDEN "


        Try
            ds.ReadXml(direccion)
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader

            Do While dr.Read
                row = ds.Tables("Detalle").NewRow
                row.Item("Campo1") = dr.Item("FECHA")
                row.Item("Campo2") = dr.Item("CAJA")
                ' ORDEN is copied to Campo3 next to the section title, so every row carries its
                ' section number as well as its label.
                row.Item("Campo3") = dr.Item("ORDEN")
                row.Item("Campo4") = dr.Item("TITULO")
                row.Item("Campo5") = dr.Item("NUMMONEDA")
                row.Item("Campo6") = dr.Item("DESMONEDA")
                row.Item("Numero1") = dr.Item("IMPORTE")

                ' Conversion follows the same rule as the cash summary: same currency keeps
                ' IMPORTE; otherwise IMPORTEINFORME is divided by cotizacion and rounded. For
                ' example, -75,000 / "7500" with 2 decimals gives -10.00 for a change row.
                If codMoneda = dr.Item("CODMONEDA") Then
                    row.Item("Numero2") = dr.Item("IMPORTE")
                Else
                    row.Item("Numero2") = Math.Round((dr.Item("IMPORTEINFORME") / cotizacion), canDecimales)
                End If
                ds.Tables("Detalle").Rows.Add(row)
            Loop
            ' The header echoes the ranges, currency name and rate as received; the rows were
            ' filtered only by the two condition strings.
            row = ds.Tables("Cabecera").NewRow
            row.Item("Campo1") = empDescripcion
            row.Item("Campo2") = desdeFecha
            row.Item("Campo3") = hastaFecha
            row.Item("Campo4") = desdeCaja
            row.Item("Campo5") = hastaCaja
            row.Item("Campo6") = moneda
            row.Item("Numero2") = cotizacion
            ds.Tables("Cabecera").Rows.Add(row)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ' dr is closed only when set, and sqlc is passed to ser.Cerrar on both success and
            ' failure.
            If Not dr Is Nothing Then
                dr.Close()
            End If
            ser.Cerrar(sqlc)
        End Try
        Return ds
    End Function


End Class
