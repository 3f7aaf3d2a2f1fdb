' Example: one day of a cash register through the libraries, against the SQL Server stand-in
' (bash stubs/SqlServer/start.sh). BD.ABD finds the connection string in DiaDeCaja.exe.config.
Module DiaDeCaja
    ' Runs sql with @p0, @p1... bound to valores through BD.ABD; gives the first column of the first row.
    Function Ejecutar(ByVal sql As String, ByVal ParamArray valores() As Object) As Object
        Dim ser As New BD.ABD
        Dim cnn As SqlClient.SqlConnection = ser.Abrir()
        Try
            Dim cmd As New SqlClient.SqlCommand(sql, cnn)
            For i As Integer = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, valores(i))
            Next
            Return cmd.ExecuteScalar()
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

    ' A new row of a master table: code MAX + 1, then the other columns' values.
    Function Nuevo(ByVal tabla As String, ByVal columnas As String, ByVal ParamArray valores() As Object) As Long
        Dim cod As Long = CLng(Ejecutar("SELECT ISNULL(MAX(" & columnas.Split(","c)(0) & "), 0) + 1 FROM " & tabla))
        Dim lista As String = String.Join(", ", Enumerable.Range(0, valores.Length + 1).Select(Function(i) "@p" & i))
        Ejecutar("INSERT INTO " & tabla & " (" & columnas & ") VALUES (" & lista & ")", {CObj(cod)}.Concat(valores).ToArray())
        Return cod
    End Function

    Sub Main()
        Dim hoy As String = Today.ToString("d/M/yyyy")
        ' The master rows the libraries read, with plain INSERTs: a new company each run.
        Dim emp As Long = Nuevo("EMPRESA", "CODEMPRESA, NOMFANTASIA", "EJEMPLO")
        Dim suc As Long = Nuevo("SUCURSAL", "CODSUCURSAL, CODEMPRESA, NUMSUCURSAL, DESSUCURSAL", emp, "1", "CENTRAL")
        Dim cob As Long = Nuevo("COBRADOR", "CODCOBRADOR, CODEMPRESA, NUMCOBRADOR, DESCOBRADOR", emp, "1", "ANA")
        Dim usu As Long = Nuevo("USUARIO", "CODUSUARIO, CODEMPRESA, DESUSUARIO", emp, "ANA")
        Dim mon As Long = Nuevo("MONEDA", "CODMONEDA, CODEMPRESA, NUMMONEDA, DESMONEDA", emp, "GS", "GUARANIES")
        Dim efectivo As Long = Nuevo("TIPOFORMACOBRO", "CODFORCOBRO, CODEMPRESA, NUMFORCOBRO, DESFORCOBRO", emp, "EFE", "EFECTIVO")
        Dim alquiler As Long = Nuevo("TIPOEGRESO", "CODTIPOEGRESO, CODEMPRESA, NUMTIPOEGRESO, DESTIPOEGRESO, PRIORIDAD", emp, "ALQ", "ALQUILER", 0)
        Dim luz As Long = Nuevo("TIPOEGRESO", "CODTIPOEGRESO, CODEMPRESA, NUMTIPOEGRESO, DESTIPOEGRESO, PRIORIDAD", emp, "LUZ", "LUZ", 0)
        Dim turno As Long = Nuevo("TURNO", "CODTURNO, CODEMPRESA, NUMTURNO, DESTURNO", emp, "1", "MAÑANA")
        ' Openings are numbered by the branch's DETPC row of the document type APT.
        Dim apt As Object = Ejecutar("SELECT MIN(CODCOMPROBANTE) FROM TIPOCOMPROBANTE WHERE NUMTIPOCOMPRO = 'APT'")
        If IsDBNull(apt) Then apt = Nuevo("TIPOCOMPROBANTE", "CODCOMPROBANTE, CODEMPRESA, NUMTIPOCOMPRO, DESCOMPROBANTE", emp, "APT", "APERTURA")
        Ejecutar("INSERT INTO DETPC (CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, IP, ULTIMO) " & _
                 "VALUES (@p0, @p1, @p2, '001', (SELECT ISNULL(MAX(NUMAPERTURA), 0) FROM CAJAAPERTURA))", emp, suc, apt)

        ' The day: register, opening with its cash, an income, an expense, the closing.
        Dim registrada As Boolean = New SentCaja.Caja().Insertar("1", suc, "", cob, usu, emp)
        Dim caja As Long = CLng(Ejecutar("SELECT NUMCAJA FROM CAJA WHERE CODEMPRESA = @p0", emp))
        Dim saldo As New DataTable
        For Each col As String In {"CodForCobro", "CodMoneda", "Cotizacion1", "Cotizacion2", "Importe"}
            saldo.Columns.Add(col)
        Next
        saldo.Rows.Add(efectivo, mon, "1", "1", "500.000")
        Dim abierta As Boolean = New sentAperturaCaja.AperturaCaja().RealizarApertura(caja, cob, usu, emp, hoy, saldo, suc, turno)
        Dim apertura As Long = CLng(Ejecutar("SELECT NUMAPERTURA FROM CAJAAPERTURA WHERE NUMCAJA = @p0", caja))
        Dim ingreso As Boolean = New SentIngresos.Ingresos().Insertar(alquiler, hoy, mon, "1", "1", "300000", caja, suc, "LOCAL 2", usu, emp, efectivo, turno)
        Dim egreso As Boolean = New SentEgresos.Egresos().Insertar(luz, 0, 0, caja, "120000", mon, "1", "1", hoy, "FACTURA ANDE", usu, emp, efectivo, turno)
        saldo.Rows(0)("Importe") = "680.000"
        Dim cerrada As Boolean = New SentCierreCaja.CierreCaja().RealizarCierre(caja, cob, usu, emp, hoy, saldo, suc, turno, apertura)
        Console.WriteLine("Caja {0}: registrada {1}, apertura {2} {3}, ingreso {4}, egreso {5}, cierre {6}",
                          caja, registrada, apertura, abierta, ingreso, egreso, cerrada)

        ' The register's balance report of the day.
        Dim informe As New TalnoTec.Informes
        informe.empCodigo = emp
        Dim ds As DataSet = informe.infSaldoCaja("1", "1", hoy, hoy, "", "", False, mon, "GUARANIES", "1", 0,
            " AND C.NUMCAJA = " & caja, "", "", "MAÑANA", "MAÑANA", CStr(apertura))
        For Each fila As DataRow In ds.Tables("Detalle").Rows
            Console.WriteLine("{0,-12} {1,-10} {2,12:N0} {3,12:N0}", fila("Campo3"), fila("Campo5"), fila("Numero2"), fila("Numero4"))
        Next
    End Sub
End Module
