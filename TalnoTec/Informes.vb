Imports System
Imports System.Data.SqlClient
Imports System.Data
Imports BD
Imports Funcion
Imports TxtMoneda
Imports System.Windows.Forms
Partial Public Class Informes
    Private funcion As New Funcion.Funcion
    Private funcionCadena As New Funcion.Cadenas
    Private sistema As New Funcion.Sistema
    ''' <summary>
    ''' Each report method opens sqlc through ser before its query and closes it through ser.Cerrar
    ''' in Finally, so the connection is released whether the query succeeded or failed.
    ''' </summary>
    Private ser As New BD.ABD
    Private sqlc As New SqlConnection
    Private sqlc1 As New SqlConnection
    ''' <summary>
    ''' One command object serves every report; each method sets its Connection and CommandText
    ''' again before running its query.
    ''' </summary>
    Private cmd As New SqlCommand
    Private cmd1 As New SqlCommand
    Private myTrans As SqlTransaction
    Private sql As String
    Private sqlc2 As New SqlConnection
    Private cmd2 As New SqlCommand
    ''' <summary>
    ''' The single DataSet is cleared and refilled by every report method and handed back by
    ''' reference, so a DataSet returned earlier loses its rows when the next report runs on the
    ''' same instance.
    ''' </summary>
    Private ds As New DataSet("INFORME")
    Private dr As SqlDataReader
    Private dr1 As SqlDataReader
    Private drDias As SqlDataReader
    Private da As SqlDataAdapter
    Private row As DataRow
    Private row1 As DataRow
    ''' <summary>
    ''' Path of DsInforme.xsd, worked out once in New and read by every report method to get the
    ''' Detalle and Cabecera tables it fills.
    ''' </summary>
    Private direccion As String
    ''' <summary>
    ''' Concatenated into every WHERE clause as the company filter, so it must be set before any
    ''' report is called; left at its default of 0, the reports only find rows whose CODEMPRESA is
    ''' 0.
    ''' </summary>
    Public empCodigo As Long
    ''' <summary>
    ''' Copied into Campo1 of the single Cabecera row that each report adds after its detail rows.
    ''' </summary>
    Public empDescripcion As String
    Private dt As DataTable

    ''' <summary>
    ''' The Finally block is empty, so any exception raised while building the path still leaves
    ''' New.
    ''' </summary>
    Sub New()
        Try
            direccion = sistema.AppPath(False)
            ' When the application path ends in "bin", four characters are cut to drop the
            ' separator as well, e.g. "C:\App\bin" becomes "C:\App" and then
            ' "C:\App\DsInforme.xsd"; any other path just gets the file name appended.
            Dim Ruta As String = direccion.Substring(direccion.Length - 3, 3)
            If Ruta = "bin" Then
                direccion = direccion.Substring(0, direccion.Length - 4)
            End If
            direccion = direccion + "\DsInforme.xsd"
        Finally

        End Try

    End Sub
    ''' <summary>
    ''' Lists every cash register of the company with its branch, account, collector, user and date,
    ''' one Detalle row per register in NUMCAJA order.
    ''' </summary>
    Function InfCaja() As DataSet
        ' Clear only removes rows; the tables loaded from the schema file stay, so Detalle and
        ' Cabecera exist for the loop below.
        ds.Clear()
        ds.ReadXml(direccion)
        sql = ""
        ' Each account subquery is wrapped in ISNULL, so a register whose CODPLANCUENTA has no
        ' PLANCUENTAS row for this company gets '' instead of NULL; style 103 formats FECGRA as
        ' dd/mm/yyyy, e.g. 05/03/2021.
        sql = "SELECT RTRIM(C.NUMEROCAJA) AS NUMEROCAJA, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, " _
        & "RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, ISNULL(RTRIM(CAST((SELECT PLA.NUMPLANCUENTA " _
        & "FROM PLANCUENTAS PLA WHERE PLA.CODEMPRESA = " & CStr(empCodigo) & " AND C.CODPLANCUENTA = PLA.CODPLANCUENTA) AS VARCHAR(40))),'')  AS NUMPLANCUENTA, " _
        & "ISNULL(RTRIM(CAST((SELECT PLA.DESPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODEMPRESA = " & CStr(empCodigo) & " AND " _
        & "C.CODPLANCUENTA = PLA.CODPLANCUENTA) AS VARCHAR(40))),'')  AS DESPLANCUENTA, RTRIM(CO.NUMCOBRADOR)AS NUMCOBRADOR, RTRIM(CO.DESCOBRADOR) AS DESCOBRADOR, U.DESUSUARIO AS USUARIO, " _
        & "CONVERT(VARCHAR(10), C.FECGRA, 103) AS FECHA FROM CAJA C " _
        & "INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL INNER JOIN " _
        & "COBRADOR CO ON C.CODCOBRADOR = CO.CODCOBRADOR INNER JOIN " _
        & "USUARIO U ON C.CODUSUARIO = U.CODUSUARIO " _
        & "WHERE C.CODEMPRESA = " & CStr(empCodigo) & " ORDER BY C.NUMCAJA"
        Try
        ds.ReadXml(direccion)
        ser.Abrir(sqlc)
        cmd.Connection = sqlc
        cmd.CommandText = sql
        dr = cmd.ExecuteReader
            Do While dr.Read
                row = ds.Tables("Detalle").NewRow
                row.Item("Campo1") = dr.Item("NUMEROCAJA")
                row.Item("Campo2") = dr.Item("NUMSUCURSAL")
                row.Item("Campo3") = dr.Item("DESSUCURSAL")
                row.Item("Campo4") = dr.Item("NUMPLANCUENTA")
                row.Item("Campo5") = dr.Item("DESPLANCUENTA")
                row.Item("Campo6") = dr.Item("NUMCOBRADOR")
                row.Item("Campo7") = dr.Item("DESCOBRADOR")
                row.Item("Campo8") = dr.Item("USUARIO")
                row.Item("Campo9") = dr.Item("FECHA")
                ds.Tables("Detalle").Rows.Add(row)
            Loop
        ' The Cabecera row is added only after the reader has been read to the end, so a failure
        ' inside the loop leaves no header row.
        row = ds.Tables("Cabecera").NewRow
        row.Item("Campo1") = empDescripcion
        ds.Tables("Cabecera").Rows.Add(row)
        Catch ex As Exception
            ' The error is shown to the user and not rethrown, so the caller still receives ds,
            ' possibly holding only part of the Detalle rows and no header.
            MsgBox(ex.ToString())
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return ds
    End Function
    ''' <summary>
    ''' Lists the company's expense types ordered by NUMTIPOEGRESO, with their account, user and
    ''' date, and shows PRIORIDAD as SI or NO.
    ''' </summary>
    Function InfTipoEgreso() As DataSet
        ds.Clear()
        ds.ReadXml(direccion)
        sql = ""
        sql = "SELECT RTRIM(T.NUMTIPOEGRESO) AS NUMTIPOEGRESO, RTRIM(T.DESTIPOEGRESO) AS DESTIPOEGRESO, " _
        & "ISNULL(RTRIM(CAST((SELECT PLA.NUMPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODEMPRESA = " & CStr(empCodigo) & " AND " _
        & "T.CODPLANCUENTA = PLA.CODPLANCUENTA) AS VARCHAR(40))),'')  AS NUMPLANCUENTA, ISNULL(RTRIM(CAST((SELECT PLA.DESPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODEMPRESA = " & CStr(empCodigo) & " AND " _
        & "T.CODPLANCUENTA = PLA.CODPLANCUENTA) AS VARCHAR(40))),'')  AS DESPLANCUENTA, T.PRIORIDAD AS PRIORIDAD, " _
        & "U.DESUSUARIO AS USUARIO, CONVERT(VARCHAR(10), T.FECGRA, 103) AS FECGRA FROM TIPOEGRESO T " _
        & "INNER JOIN USUARIO U ON T.CODUSUARIO = U.CODUSUARIO WHERE T.CODEMPRESA = " & CStr(empCodigo) & " ORDER BY T.NUMTIPOEGRESO "
        Try
            ds.ReadXml(direccion)
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            Do While dr.Read()
                row = ds.Tables("Detalle").NewRow
                row.Item("Campo1") = dr.Item("NUMTIPOEGRESO")
                row.Item("Campo2") = dr.Item("DESTIPOEGRESO")
                row.Item("Campo3") = dr.Item("NUMPLANCUENTA")
                row.Item("Campo4") = dr.Item("DESPLANCUENTA")
                row.Item("Campo5") = dr.Item("USUARIO")
                row.Item("Campo6") = dr.Item("FECGRA")
                ' Only a PRIORIDAD of exactly 1 is printed as SI; 0 and every other value print
                ' NO.
                If (dr.Item("PRIORIDAD") = 1) Then
                    row.Item("Campo7") = "SI"
                Else
                    row.Item("Campo7") = "NO"
                End If
                ds.Tables("Detalle").Rows.Add(row)
            Loop

            row = ds.Tables("Cabecera").NewRow
            row.Item("Campo1") = empDescripcion
            ds.Tables("Cabecera").Rows.Add(row)
        Catch ex As Exception
            MsgBox(ex.ToString())
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Lists the company's currencies. tipo 1 sorts by the zero-padded number and any other value
    ''' sorts by the trimmed code.
    ''' </summary>
    Function infMoneda(ByVal tipo As Byte) As DataSet
        ds.Clear()
        sql = ""
        ' NUMERO left-pads the code with zeros to five characters, e.g. "12" becomes "00012", so
        ' tipo 1 sorts numerically, while CODIGO sorts as text, where "100" comes before "20"; for
        ' a code longer than five characters REPLICATE gets a negative count and NUMERO is NULL. A
        ' DECIMALES or PRIORIDAD other than 0 or 1 falls through the CASE and comes out NULL.
        sql = "SELECT REPLICATE('0',5-LEN(RTRIM(NUMMONEDA)))+LTRIM(RTRIM(NUMMONEDA)) AS NUMERO," _
        & " RTRIM(NUMMONEDA) AS CODIGO, " _
        & "RTRIM(DESMONEDA) AS DESCRIPCION, RTRIM(SIMBOLO) AS SIMBOLO," _
        & " CASE DECIMALES WHEN 0 THEN 'NO' WHEN 1 THEN 'SI' END AS DECIMALES, " _
        & "CASE PRIORIDAD WHEN 0 THEN 'NO' WHEN 1 THEN 'SI' END AS PREDETERMINADO FROM MONEDA WHERE CODEMPRESA = " & CStr(empCodigo) & " ORDER BY "
        ' The ORDER BY text above ends open, so exactly one of these branches has to supply the
        ' sort column.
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
            Do While dr.Read()
                row = ds.Tables("Detalle").NewRow
                row.Item("Campo1") = dr.Item("CODIGO")
                row.Item("Campo2") = dr.Item("DESCRIPCION")
                row.Item("Campo3") = dr.Item("SIMBOLO")
                row.Item("Campo4") = dr.Item("DECIMALES")
                row.Item("Campo5") = dr.Item("PREDETERMINADO")
                ds.Tables("Detalle").Rows.Add(row)
            Loop

            row = ds.Tables("Cabecera").NewRow
            row.Item("Campo1") = empDescripcion
            ds.Tables("Cabecera").Rows.Add(row)
        Catch ex As Exception
            MsgBox(ex.ToString())
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Lists received cheques, filtered by the caller's condiciones, grouped by branch and state.
    ''' Each amount is converted into the report currency, and the chosen ranges are echoed in the
    ''' header row.
    ''' </summary>
    Function InfCajaChequesRecibidos(ByVal desdeSucursal As String, ByVal hastaSucursal As String, _
    ByVal desdeCliente As String, ByVal hastaCliente As String, _
    ByVal desdeBanco As String, ByVal hastaBanco As String, _
    ByVal desdeEstado As String, ByVal hastaEstado As String, _
    ByVal desdeFecha As String, ByVal hastaFecha As String, _
    ByVal desdeMoneda As String, ByVal hastaMoneda As String, _
    ByVal desSucursal1 As String, ByVal desSucursal2 As String, _
    ByVal desCliente1 As String, ByVal desCliente2 As String, _
    ByVal desBanco1 As String, ByVal desBanco2 As String, _
    ByVal desEstado1 As String, ByVal desEstado2 As String, _
    ByVal desMoneda1 As String, ByVal desMoneda2 As String, _
    ByVal codMoneda As Long, ByVal MonedaInforme As String, _
    ByVal desMonedaInforme As String, _
    ByVal CotizacionMonedaInf As Decimal, ByVal decimalMonedaInf As Integer, ByVal condiciones As String, _
    ByVal orden As String, ByVal desOrden As String, ByVal Ascendente As String, _
    ByVal tipoFecha As String, ByVal NumTurnoDesde As String, ByVal NumturnoHasta As String, _
    ByVal desturno1 As String, ByVal desturno2 As String) As DataSet

        ds.Clear()
        ' FC and FR are both joined on I.CODINGRESO, so an income linked to several
        ' CAJAFACTURASCOBRADAS rows yields the same cheque once per such row, each time with that
        ' sale's client.
        sql = "SELECT RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, " _
        & "(RTRIM(CL.APELLIDO)+' , '+RTRIM(CL.NOMBRE)) AS CLIENTE, RTRIM(CR.NUMCHEQUE) AS NUMCHEQUE, " _
        & "CR.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " _
        & "RTRIM(M.DESMONEDA) AS DESMONEDA, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, " _
        & "RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, RTRIM(B.NUMBANCO) AS NUMBANCO, " _
        & "RTRIM(B.DESBANCO) AS DESBANCO, CONVERT(VARCHAR(10), I.FECINGRESO, 103) AS FECHAMOV, " _
        & "CONVERT(VARCHAR(10), CR.FECHAVCTO, 103) AS FECHAVENCIMIENTO, " _
        & "CONVERT(VARCHAR(10), CR.FECGRA, 103) AS FECGRA, RTRIM(E.NUMESTADO) AS NUMESTADO, " _
        & "RTRIM(E.DESESTADO) AS DESESTADO, RTRIM(U.USUGRA) AS USUGRA, " _
        & "CR.IMPORTE AS IMPORTE, (CR.IMPORTE * CR.COTIZACION1) AS IMPORTEINFORME, RTRIM(CR.LIBRADOR) AS LIBRADOR, " _
        & "RTRIM(T.NUMTURNO) AS NUMTURNO, RTRIM(T.DESTURNO) AS DESTURNO, " _
        & "T.CODTURNO AS CODTURNO FROM CAJAINGRESOS I " _
        & "INNER JOIN CAJAFACTURASCOBRADAS FC ON I.CODINGRESO = FC.CODINGRESO " _
        & "INNER JOIN VENTAS V ON FC.CODVENTA = V.CODVENTA " _
        & "INNER JOIN CLIENTES CL ON V.CODCLIENTE = CL.CODCLIENTE " _
        & "INNER JOIN CAJAFORMACOBRO FR ON I.CODINGRESO = FR.CODINGRESO INNER JOIN " _
        & "CAJACHEQUESRECIBIDOS CR ON FR.CODFORMACOBRO = CR.CODFORMACOBRO AND FR.CODINGRESO = CR.CODINGRESO " _
        & "INNER JOIN MONEDA M ON CR.CODMONEDA = M.CODMONEDA " _
        & "INNER JOIN SUCURSAL S ON CR.CODSUCURSAL = S.CODSUCURSAL INNER JOIN " _
        & "BANCO B ON CR.CODBANCO = B.CODBANCO INNER JOIN " _
        & "ESTADOCHEQUE E ON CR.CODESTADO = E.CODESTADO INNER JOIN " _
        & "USUARIO U ON CR.CODUSUARIO = U.CODUSUARIO " _
        & "INNER JOIN TURNO T ON I.CODTURNO = T.CODTURNO " _
        & "WHERE CR.CODEMPRESA = " & CStr(empCodigo) & " "
        ' condiciones is pasted right after the company filter, so it must begin with AND and end
        ' with a space before ORDER BY; tipoFecha must be a column expression for CONVERT, and
        ' orden plus Ascendente are appended after NUMCHEQUE, so the direction applies only to the
        ' last sort term.
        sql = sql & condiciones & "ORDER BY S.NUMSUCURSAL, E.NUMESTADO, " _
        & "CONVERT(DATETIME, " & tipoFecha & ", 103), NUMBANCO, NUMCHEQUE " & orden & Ascendente
        Try
            ds.ReadXml(direccion)
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            Do While dr.Read()
                row = ds.Tables("Detalle").NewRow
                row.Item("Campo1") = dr.Item("NUMSUCURSAL")
                row.Item("Campo2") = dr.Item("DESSUCURSAL")
                row.Item("Campo3") = dr.Item("NUMESTADO")
                row.Item("Campo4") = dr.Item("DESESTADO")
                row.Item("Campo16") = dr.Item("NUMTURNO")
                row.Item("Campo17") = dr.Item("DESTURNO")

                ' Only the exact text "CR.FECHAVCTO" puts the due date in the main date column;
                ' any other tipoFecha shows the movement date there and the due date as the
                ' secondary one, with labels to match.
                If (tipoFecha = "CR.FECHAVCTO") Then
                    row.Item("Campo5") = dr.Item("FECHAVENCIMIENTO")
                    row.Item("Campo14") = "Fecha Vencimiento"
                    row.Item("Campo12") = dr.Item("FECHAMOV")
                    row.Item("Campo15") = " Emision"
                Else
                    row.Item("Campo5") = dr.Item("FECHAMOV")
                    row.Item("Campo14") = "Fecha Movimiento"
                    row.Item("Campo12") = dr.Item("FECHAVENCIMIENTO")
                    row.Item("Campo15") = " Vcto."
                End If
                row.Item("Campo6") = dr.Item("NUMBANCO")
                row.Item("Campo7") = dr.Item("DESBANCO")
                row.Item("Campo8") = dr.Item("NUMCHEQUE")
                row.Item("Campo9") = dr.Item("NUMCLIENTE")
                row.Item("Campo10") = dr.Item("CLIENTE")
                row.Item("Campo11") = dr.Item("NUMMONEDA")
                row.Item("Campo13") = dr.Item("LIBRADOR")
                row.Item("Numero1") = dr.Item("IMPORTE")
                ' A cheque already in the report currency keeps its original amount, so no
                ' rounding is applied to it.
                If codMoneda = dr.Item("CODMONEDA") Then
                    row.Item("Numero2") = dr.Item("IMPORTE")
                Else
                    ' IMPORTEINFORME is IMPORTE times the cheque's COTIZACION1, divided here by
                    ' the report currency's rate, e.g. 100 at 7000 with a report rate of 1 gives
                    ' 700000. Math.Round rounds midpoints to even by default, so 2.5 with 0
                    ' decimals becomes 2.
                    row.Item("Numero2") = Math.Round(((dr.Item("IMPORTEINFORME") / CotizacionMonedaInf)), decimalMonedaInf)
                End If
                
                row.Item("Numero3") = CotizacionMonedaInf
                ds.Tables("Detalle").Rows.Add(row)
            Loop

            ' The header repeats the filter ranges as code plus description, e.g. desdeSucursal
            ' "1" with "CENTRAL" gives "1 CENTRAL"; the dates and turn descriptions go in
            ' unchanged.
            row = ds.Tables("Cabecera").NewRow
            row.Item("Campo1") = empDescripcion
            row.Item("Campo2") = MonedaInforme & " " & desMonedaInforme
            row.Item("Campo3") = desOrden.ToUpper
            row.Item("Campo4") = desdeSucursal & " " & desSucursal1
            row.Item("Campo5") = hastaSucursal & " " & desSucursal2
            row.Item("Campo6") = desdeCliente & " " & desCliente1
            row.Item("Campo7") = hastaCliente & " " & desCliente2
            row.Item("Campo8") = desdeBanco & " " & desBanco1
            row.Item("Campo9") = hastaBanco & " " & desBanco2
            row.Item("Campo10") = desdeEstado & " " & desEstado1
            row.Item("Campo11") = hastaEstado & " " & desEstado2
            row.Item("Campo12") = desdeFecha
            row.Item("Campo13") = hastaFecha
            row.Item("Campo14") = desdeMoneda & " " & desMoneda1
            row.Item("Campo15") = hastaMoneda & " " & desMoneda2
            row.Item("Campo16") = desturno1
            row.Item("Campo17") = desturno2
            ds.Tables("Cabecera").Rows.Add(row)
        Catch ex As Exception
            ' Unlike the other reports, only the message is shown, not the stack trace; the partly
            ' filled ds is still returned.
            MsgBox("Error" & vbNewLine & ex.Message)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Lists the company's collectors with their user name, sorted by padded number when tipo is 1
    ''' and by code text otherwise, as in infMoneda.
    ''' </summary>
    Function infCobrador(ByVal tipo As Byte) As DataSet
        ds.Clear()
        sql = ""
        ' The LEFT OUTER JOIN keeps collectors whose USUARIO matches no user row, and ISNULL
        ' prints '' for them instead of NULL.
        sql = " SELECT REPLICATE('0',5-LEN(RTRIM(C.NUMCOBRADOR)))+LTRIM(RTRIM(NUMCOBRADOR)) AS NUMERO, " _
        & " RTRIM(C.NUMCOBRADOR) AS CODIGO, RTRIM(C.DESCOBRADOR) AS DESCRIPCION, " _
        & " ISNULL(RTRIM(U.DESUSUARIO), '') AS DESUSUARIO " _
        & " FROM COBRADOR C " _
        & " LEFT OUTER JOIN USUARIO U ON " _
        & " C.USUARIO = U.CODUSUARIO " _
        & " WHERE C.CODEMPRESA = " & CStr(empCodigo) & " " _
        & " ORDER BY "
        ' The ORDER BY text above ends open, so exactly one of these branches must append the sort
        ' column.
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
            Do While dr.Read()
                row = ds.Tables("Detalle").NewRow
                row.Item("Campo1") = dr.Item("CODIGO")
                row.Item("Campo2") = dr.Item("DESCRIPCION")
                row.Item("Campo3") = dr.Item("DESUSUARIO")
                ds.Tables("Detalle").Rows.Add(row)
            Loop
            row = ds.Tables("Cabecera").NewRow
            row.Item("Campo1") = empDescripcion
            ds.Tables("Cabecera").Rows.Add(row)
        Catch ex As Exception
            MsgBox(ex.ToString())
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return ds
    End Function
   
End Class
