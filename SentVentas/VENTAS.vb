''' <summary>
''' Saves, deletes and edits sales in a SQL Server database, and reads their parts back into
''' DataTables. Each writing method opens the instance's single connection, starts a named
''' transaction and attaches it to the shared command. It then runs batches assembled by string
''' concatenation, logs the change through auditoria with that same command, and commits; on any
''' exception it rolls back and returns 0 or False. Most numbers arrive as display text and become
''' SQL literals by removing '.' and then replacing ',' with '.'. The reading methods clear and
''' refill tables held in fields and return those same objects, and because connection, command,
''' reader and tables are all instance fields, calls on one instance must not overlap.
''' </summary>
Public Class Ventas
    Dim funcion As New Funcion.Funcion
    Dim auditoria As New SentAuditoria.Auditoria
    Dim ser As New BD.ABD
    ''' <summary>
    ''' One connection per instance, shared by every method. Each method hands it to ser.Abrir at
    ''' the start and to ser.Cerrar in its Finally block. The transactional methods call
    ''' BeginTransaction on it right after ser.Abrir, which only works on an open connection.
    ''' </summary>
    Dim sqlc As New SqlClient.SqlConnection
    ''' <summary>
    ''' Shared command reused by every method and by ValorProducto. Its Parameters collection
    ''' carries over from one statement to the next unless cleared, which is why most batches clear
    ''' it first. ObtenerFacturas replaces this instance with a new command.
    ''' </summary>
    Dim cmd As New SqlClient.SqlCommand
    ''' <summary>
    ''' Transaction of the insert and modify paths; Eliminar and CambiarDatos declare a local one
    ''' instead. The same object is set on cmd.Transaction, so every command run through cmd joins
    ''' it until Commit or Rollback, including the audit call that receives cmd.
    ''' </summary>
    Dim myTrans As SqlClient.SqlTransaction
    '-------------
    Dim sql As String
    ''' <summary>
    ''' Reader shared by all methods. Unless multiple active result sets are enabled on the
    ''' connection, a reader still open makes the next command on it fail, so each read is closed
    ''' before the following statement runs.
    ''' </summary>
    Dim dr As SqlClient.SqlDataReader
    ''' <summary>
    ''' Adapter rebuilt around cmd by each reading method. Fill finds the connection already open
    ''' and leaves it open, so ser.Cerrar in Finally is what releases it.
    ''' </summary>
    Dim da As SqlClient.SqlDataAdapter
    ''' <summary>
    ''' Result tables handed back by the reading methods. Each method clears only the rows and fills
    ''' the same object again, so a reference a caller got earlier now shows the new rows. Columns
    ''' from an earlier fill stay, and Fill adds any new ones. The name given in the constructor
    ''' becomes the table's TableName.
    ''' </summary>
    Dim dtCodigo As New DataTable("CODIGO")
    Dim dtDescripcion As New DataTable("DESCRIPCION")
    Dim dtDetalle As New DataTable("DETALLE")
    Dim dtProducto As New DataTable("PRODUCTO")
    Dim dtPrioridad As New DataTable("PRIORIDAD")
    Dim dtPrecio As New DataTable("PRECIO")
    Dim dtFormaCobro As New DataTable("FORMACOBRO")
    Dim dtCheque As New DataTable("CHEQUE")
    Dim dtTarjeta As New DataTable("TARJETA")
    Dim dtNotaCredito As New DataTable("NOTACREDITO")
    Dim dtPresupuestoVenta As New DataTable("PRESUPUESTOVENTA")
    Dim dt As New DataTable
    Dim dtEnvase As New DataTable
    Dim dtVentaTarjeta As New DataTable("VentaTarjeta")
    '--------
    Dim costo_promedio As String
    '-------
    Dim importeLinea, strImporte, strImportegravada, striva As String

#Region "funciones al guardar del formulario - ventas"
    ''' <summary>
    ''' Saves a counter sale in one transaction. It writes the header with the next free receipt
    ''' number, then a detail line and a stock decrease for each row of detalles. It adds a cash
    ''' ingreso linked to the sale and one forma cobro row for the whole total. Totals, percentages
    ''' and cotizaciones are spliced into the header INSERT as received. Only the per-line values,
    ''' vuelto and the forma cobro amount are converted from display format here. Returns the new
    ''' CODVENTA, or 0 on failure or when no timbrado is found.
    ''' </summary>
    Public Function Insertar(ByVal codMoneda As Long, _
                               ByVal codUsuario As Long, _
                               ByVal codEmpresa As Long, _
                               ByVal codSucursal As Integer, _
                               ByVal numsucursal As String, _
                               ByVal codCliente As Long, _
                               ByVal codComprobante As Integer, _
                               ByVal numVenta As String, _
                               ByVal numVentaTimbrado As String, _
                               ByVal fechaVenta As Date, _
                               ByVal cotizacion1 As String, _
                               ByVal cotizacion2 As String, _
                               ByVal total_exenta As String, _
                               ByVal total_gravada As String, _
                               ByVal total_iva As String, _
                               ByVal total_descuento As String, _
                                      ByVal porcendescuento As String, _
                               ByVal codvendedor As Integer, _
                               ByVal estado As Integer, _
                               ByVal tipoVenta As String, _
                               ByVal detalles As DataTable, _
                               ByVal detcobranza As DataTable, _
                               ByVal modalidad As String, _
                               ByVal DirEnvio As String, _
                               ByVal codigo_ip As String, _
                               ByVal numCaja As Long, _
                               ByVal vuelto As String, _
                               ByRef dtFormaCobro As DataTable, _
                               ByRef dtCheque As DataTable, _
                               ByVal dtTarjeta As DataTable, _
                               ByVal dtNotaCredito As DataTable, _
                               ByVal dtPresupuestoVenta As DataTable, _
                               ByVal codTurno As Long, _
                               ByVal importedescontado As String, _
                               ByVal ClienteFactura As String, ByVal NUMAPERTURA As Long, _
                               ByVal sucursaltimbrado As String, _
                               ByVal expedicion As String, _
                               ByVal nroTimbrado As String, _
                               ByVal IVA_VENTAS As String, _
                               ByVal IRE_VENTAS As String, _
                               ByVal IRP_RSP_VENTAS As String, _
                               ByVal NOIMPUTA_VENTAS As String _
                               ) As Long

        ser.Abrir(sqlc)
        ' Rollback in the Catch block refers to this transaction by the same name. Every statement
        ' below, including the MAX+1 code reads, runs under ReadCommitted inside it.
        Me.myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "insertarventas")
        cmd.Connection = sqlc
        cmd.Transaction = Me.myTrans

        Dim codVenta As Long
        Dim codCobranza As Long
        Dim numVentaReturn As String
        Dim importeCobranza As String
        Dim costo As String
        Dim cantidad, porcenIVA, porcenDesc, porcenCom As String
        Dim precioVentaBruto, precioVentaNeto, precioVentaLista As String
        Dim costopromedio As Long
        Dim codAuditoria As Long
        Dim porcen As Decimal = 100
        Dim rowproducto As DataRow
        Dim totalIva As Decimal = 0
        ' ClienteFactura is concatenated unquoted into the VALUES list. "0" is therefore replaced
        ' by the literal NULL, which leaves CODCLIENTEFACTURA empty; any other text goes in as a
        ' number.
        If ClienteFactura = "0" Then
            ClienteFactura = "NULL"
        End If
        Try


            sql = ""
            ' Whatever tipoVenta the caller passes, every sale saved by this method is stored with
            ' TIPOVENTA 3.
            tipoVenta = "3"

            ' The timbrado comes from the DETPC row matching this comprobante, sucursal and IP. It
            ' is spliced unquoted into the batch, both into @TIMBRADO and into the
            ' duplicate-number check.
            Dim timbrado As String = funcion.Descripcion_Tabla("NROTIMBRADO", "DETPC", "CODCOMPROBANTE = " & codComprobante & " AND CODSUCURSAL = " & codSucursal & " AND IP", codigo_ip, codEmpresa)
            ' An empty result stops before any statement runs. The user sees a message, the
            ' Finally block still passes the connection to ser.Cerrar, and the caller gets 0
            ' because codVenta was never set.
            If timbrado = "" Then
                MsgBox("Falta timbrado en el rango del comprobante")
                Exit Function
            End If
            ' One batch picks the sale code and the receipt number, then saves the header. @CODIGO
            ' is MAX(CODVENTA)+1, and @NUMORDEN starts at DETPC.ULTIMO+1, or 1 when ULTIMO is
            ' NULL. The loop builds sucursaltimbrado + expedicion + the order padded to 7 digits,
            ' moving on while that number already exists for this sucursal, comprobante and
            ' timbrado. With "001", "002" and ULTIMO 41 it tries 0010020000042, then 0010020000043
            ' if taken. NUMVENTA gets the built number, NUMVENTATIMBRADO the bare order, and
            ' DETPC.ULTIMO is set to the order used.
            sql = "DECLARE @EXISTE NUMERIC(18), " & vbCrLf & _
                "@CONDICION INTEGER, " & vbCrLf & _
                "@TIMBRADO VARCHAR(25), " & vbCrLf & _
                "@NUMEROCOMPROBANTE VARCHAR(20), " & vbCrLf & _
                "@NUMEROCOMPROBANTE1 AS VARCHAR(20), " & vbCrLf & _
                "@NUMORDEN NUMERIC(18), " & vbCrLf & _
                "@CODIGO AS NUMERIC(18), " & vbCrLf & _
                "@NUMSUCURSAL AS CHAR(3) " & vbCrLf & _
                "SET @CODIGO = (SELECT ISNULL(MAX(CODVENTA), 0) + 1 FROM VENTAS) " & vbCrLf & _
                "SET @NUMSUCURSAL = @PNUMSUCURSAL" & vbCrLf & _
                "SET @CONDICION = 10 " & vbCrLf & _
                "SET @TIMBRADO = " & timbrado & vbCrLf & _
                "SET @NUMORDEN = (SELECT ISNULL(D.ULTIMO + 1,1) AS ULTIMO FROM DETPC D " & vbCrLf & _
                "WHERE D.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
                "AND D.CODSUCURSAL = " & codSucursal & " " & vbCrLf & _
                "AND D.IP = @PIP " & vbCrLf & _
                "AND D.CODCOMPROBANTE = " & codComprobante & ") " & vbCrLf & _
                "WHILE @CONDICION = 10 " & vbCrLf & _
                vbTab & "BEGIN " & vbCrLf & _
                "       SET @NUMEROCOMPROBANTE1 = @PSUCURSALTIMBRADO + @PEXPEDICION + REPLICATE('0', 7 - LEN(@NUMORDEN)) + RTRIM(@NUMORDEN) " & vbCrLf & _
                vbTab & vbTab & "SELECT @EXISTE=ISNULL(MAX(CODVENTA),0) FROM VENTAS " & vbCrLf & _
                "       WHERE NUMVENTA = @NUMEROCOMPROBANTE1  " & vbCrLf & _
                "       AND CODSUCURSAL = " & codSucursal & " " & vbCrLf & _
                "       AND CODCOMPROBANTE = " & codComprobante & " " & vbCrLf & _
                "       AND NROTIMBRADO = " & timbrado & " " & vbCrLf & _
                vbTab & vbTab & "IF @EXISTE = 0 " & vbCrLf & _
                vbTab & vbTab & vbTab & "BEGIN " & vbCrLf & _
                vbTab & vbTab & vbTab & vbTab & "SET @NUMEROCOMPROBANTE = @NUMEROCOMPROBANTE1 " & vbCrLf & _
                vbTab & vbTab & vbTab & vbTab & "SET @CONDICION = 20 " & vbCrLf & _
                vbTab & vbTab & vbTab & "END " & vbCrLf & _
                vbTab & vbTab & "ELSE " & vbCrLf & _
                vbTab & vbTab & vbTab & "BEGIN " & vbCrLf & _
                vbTab & vbTab & vbTab & vbTab & "SET @NUMORDEN = @NUMORDEN + 1 " & vbCrLf & _
                vbTab & vbTab & vbTab & "END " & vbCrLf & _
                vbTab & "END " & vbCrLf & _
            "INSERT INTO VENTAS(CODVENTA, CODMONEDA, CODUSUARIO, CODEMPRESA, CODSUCURSAL, " & vbCrLf & _
            "CODCLIENTE, CODCOMPROBANTE, NUMVENTA, NUMVENTATIMBRADO, FECHAVENTA, PORCENTAJEDESCUENTO, CODVENDEDOR, TIPOVENTA, " & vbCrLf & _
            "COTIZACION1, COTIZACION2, MODALIDADPAGO, " & vbCrLf & _
            "TOTALEXENTA, TOTALGRAVADA, TOTALIVA, TOTALDESCUENTO, ESTADO," & vbCrLf & _
            "FECGRA, DIRENVIO, IMPORTEDESCONTADO, NUMCAJA, CODTURNO, CODCLIENTEFACTURA," & vbCrLf & _
            "NUMAPERTURA, NROTIMBRADO, " & vbCrLf & _
            "IMPUTAIVA," & vbTab & "IMPUTAIRE," & vbTab & "IMPUTAIRP_RSP," & vbTab & "NOIMPUTA) " & vbCrLf & _
            "VALUES (@CODIGO," & codMoneda & ", " & codUsuario & ", " & vbCrLf & _
            codEmpresa & ", " & codSucursal & ", " & codCliente & ", " & vbCrLf & _
            codComprobante & ", @NUMEROCOMPROBANTE1, @NUMORDEN, @PFECHAVENTA, " & vbCrLf & _
            porcendescuento & ", " & codvendedor & ", " & tipoVenta & ", " & vbCrLf & _
            cotizacion1 & ", " & cotizacion2 & ", @PMODALIDAD, " & vbCrLf & _
            total_exenta & ", " & total_gravada & ", " & total_iva & ", " & vbCrLf & _
            total_descuento & ", " & estado & ", GETDATE(), @PDIRENVIO, " & importedescontado & ", " & numCaja & ", " & codTurno & ", " & ClienteFactura & "," & NUMAPERTURA & ", RTRIM(@TIMBRADO)  ," & _
            IVA_VENTAS & ", " & IRE_VENTAS & ", " & IRP_RSP_VENTAS & ", " & NOIMPUTA_VENTAS & ") " & vbCrLf & _
            "UPDATE DETPC SET ULTIMO =  @NUMORDEN " & vbCrLf & _
            "WHERE IP = @PIP AND CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
            "AND CODSUCURSAL = " & codSucursal & " AND CODCOMPROBANTE = " & codComprobante & " " & vbCrLf & _
            "SELECT @CODIGO AS CODIGO, @NUMEROCOMPROBANTE AS NUMERO "
            ' The text values are sent as parameters. If(x, "") turns Nothing into an empty
            ' string, because a parameter whose value is Nothing is not sent and the batch would
            ' then fail on an undeclared name.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@PNUMSUCURSAL", If(numsucursal, ""))
            cmd.Parameters.AddWithValue("@PIP", If(codigo_ip, ""))
            cmd.Parameters.AddWithValue("@PSUCURSALTIMBRADO", If(sucursaltimbrado, ""))
            cmd.Parameters.AddWithValue("@PEXPEDICION", If(expedicion, ""))
            cmd.Parameters.AddWithValue("@PMODALIDAD", If(modalidad, ""))
            cmd.Parameters.AddWithValue("@PDIRENVIO", If(DirEnvio, ""))
            cmd.Parameters.AddWithValue("@PFECHAVENTA", fechaVenta)
            cmd.CommandText = sql
            ' The last SELECT of the batch yields one row with the new CODIGO and the formatted
            ' NUMERO. CODIGO links every detail, ingreso and forma cobro row written below, and
            ' NUMERO goes to the audit entry.
            dr = cmd.ExecuteReader
            If dr.HasRows Then
                dr.Read()
                codVenta = dr.Item("CODIGO")
                numVentaReturn = dr.Item("NUMERO")
                dr.Close()
            End If
            cmd.Parameters.Clear()

            ' Detail statements are gathered into one batch and sent in a single ExecuteNonQuery
            ' after the loop. The two variables are declared once at its head and reassigned for
            ' each line. With an empty detalles the batch is just the DECLARE, so it runs without
            ' inserting anything.
            sql = "DECLARE @CODPRODUCTO NUMERIC(18), @CODSUCURSAL NUMERIC(18) " & vbCrLf
            For i = 0 To detalles.Rows.Count - 1

                ' Quantities arrive in display format, with '.' for thousands and ',' for
                ' decimals. Removing the dots first and then turning commas into dots gives SQL
                ' literal form, so "1.250,5" becomes "1250.5". The order matters, since swapping
                ' the two calls would strip the decimal point just created. The same pair of
                ' Replace calls prepares every number spliced in below.
                cantidad = detalles.Rows(i).Item("Cantidad_AFacturar")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")

                ' Cantidad1 and precioNeto read the raw cells through implicit conversion, so they
                ' hold numbers for the line amount while the string copies hold the SQL text.
                Dim Cantidad1 As Decimal
                Dim precioNeto As Decimal
                precioNeto = detalles.Rows(i).Item("Precio")
                Cantidad1 = detalles.Rows(i).Item("Cantidad_AFacturar")
                Dim PrecioDetalle As String
                Dim PrecioBruto As String
                Dim LineaDetalle As String
                PrecioBruto = detalles.Rows(i).Item("Precio")
                PrecioBruto = PrecioBruto.Replace(".", "")
                PrecioBruto = PrecioBruto.Replace(",", ".")

                PrecioDetalle = detalles.Rows(i).Item("Precio")
                PrecioDetalle = PrecioDetalle.Replace(".", "")
                PrecioDetalle = PrecioDetalle.Replace(",", ".")

                LineaDetalle = detalles.Rows(i).Item("Precio")
                LineaDetalle = LineaDetalle.Replace(".", "")
                LineaDetalle = LineaDetalle.Replace(",", ".")
                '-----------------------------------------------------------------------------------------
                costo = ValorProducto("COSTOPP", detalles.Rows(i).Item("CODIGO").ToString.Trim)
                costo = costo.Replace(".", "")
                costo = costo.Replace(",", ".")
                Dim ultimocosto As String
                ultimocosto = ValorProducto("ULTIMOCOSTO", detalles.Rows(i).Item("CODIGO").ToString.Trim)
                ultimocosto = ultimocosto.Replace(".", "")
                ultimocosto = ultimocosto.Replace(",", ".")
                ' Commission, discount and IVA percentages are stored as 0 for these lines. The
                ' integer 0 becomes the string "0", which the Replace calls leave unchanged.
                porcenCom = 0
                porcenCom = porcenCom.Replace(".", "")
                porcenCom = porcenCom.Replace(",", ".")
                porcenDesc = 0
                porcenDesc = porcenDesc.Replace(".", "")
                porcenDesc = porcenDesc.Replace(",", ".")
                porcenIVA = 0
                porcenIVA = porcenIVA.Replace(".", "")
                porcenIVA = porcenIVA.Replace(",", ".")
                ' IMPORTEDESCUENTO defaults to the literal NULL. It gets a value only when the
                ' sale carries a discount and the detail price is below the list price, computed
                ' as (list − detail) × Cantidad; for example (1000 − 900) × 3 = 300.
                Dim importedesc As String = "NULL"
                If importedescontado > 0 Then
                    If CDec(PrecioDetalle) < CDec(LineaDetalle) Then
                        importedesc = (CDec(LineaDetalle) - CDec(PrecioDetalle)) * CDec(detalles.Rows(i).Item("Cantidad"))
                        importedesc = importedesc.Replace(".", "")
                        importedesc = importedesc.Replace(",", ".")
                    Else
                        importedesc = "NULL"
                    End If
                End If
                ' The line amount is price × quantity rounded to whole units, so 1333.33 × 3 =
                ' 3999.99 is stored as 4000. Math.Round rounds halves to even by default, so 0.5 ×
                ' 5 = 2.5 becomes 2.
                importeLinea = Math.Round(precioNeto * Cantidad1, 0)
                importeLinea = importeLinea.Replace(".", "")
                importeLinea = importeLinea.Replace(",", ".")

                ' The product code comes from the same barcode lookup. When no barcode matches,
                ' ExecuteScalar gives Nothing, which converts to 0 as a Long.
                Dim CodProducto As Long = ValorProducto("CODPRODUCTO", detalles.Rows(i).Item("CODIGO").ToString.Trim)
                ' Each line inserts one VENTASDETALLE row with currency 1 and LINEANUMERO set to
                ' the zero-based loop index, then reduces that product's stock in this sucursal.
                ' When no PRODUCTOSUCURSAL row exists yet, one is created with a negative
                ' quantity. Selling 3 of a product never stocked there leaves CANTIDAD at −3,
                ' STOCKINICIAL at 0 and ULTIMOINVENTARIO at the sale date.
                sql = sql & "SET @CODPRODUCTO = " & CodProducto & " " & vbCrLf & _
                    "SET @CODSUCURSAL = " & codSucursal & " " & vbCrLf & _
                    "INSERT INTO VENTASDETALLE(CODPRODUCTO, CODVENTA, CODMONEDA, CANTIDADVENTA, " & _
                    "PRECIOVENTABRUTO, PRECIOVENTANETO, PRECIOVENTALISTA, COSTOPROMEDIO,COSTOULTIMO, IVA, [DESC], PORCENCOMI, LINEANUMERO, IMPORTELINEA, IMPORTEDESCUENTO) " & _
                    "VALUES (@CODPRODUCTO, " & codVenta & ",  1, " & cantidad & ", " & PrecioBruto & ", " & _
                    PrecioDetalle & ", " & LineaDetalle & ", " & costo & ", " & ultimocosto & ", " & porcenIVA & ", " & _
                    porcenDesc & ", " & porcenCom & ", " & i & ", " & _
                    importeLinea & ", " & importedesc & " )" & vbCrLf & _
                    "IF EXISTS(SELECT CODPRODUCTO FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL) " & vbCrLf & _
                        "BEGIN  " & _
                              "  UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - " & cantidad & _
                              "    WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL END " & vbCrLf & _
                    "ELSE BEGIN  " & _
                              "  INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO, CODSUCURSAL, CANTIDAD,  " & _
                              "  STOCKINICIAL, ULTIMOINVENTARIO,FECGRA)  " & _
                              "  VALUES(@CODPRODUCTO,@CODSUCURSAL,- " & cantidad & ", 0, @PFECHAVENTA, GETDATE()) END " & vbCrLf

            Next
            ' Every ELSE branch of the batch uses @PFECHAVENTA. It has to be added here, after the
            ' last ValorProducto call has emptied the collection.
            cmd.Parameters.AddWithValue("@PFECHAVENTA", fechaVenta)
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' vuelto is converted from display format here, while cotizacion1 and cotizacion2 go
            ' into CAJAINGRESOS as received.
            vuelto = vuelto.Replace(".", "")
            vuelto = vuelto.Replace(",", ".")

            sql = ""
            ' Second batch: the ingreso code is MAX(CODINGRESO)+1, and the ingreso row gets
            ' TIPOINGRESO 0 and an empty OBSERVACION. CAJAFACTURASCOBRADAS links the ingreso to
            ' the sale, and the final SELECT hands the code back for the forma cobro row.
            sql = "DECLARE @CODIGO NUMERIC(18) SET @CODIGO = (SELECT ISNULL(MAX(CODINGRESO),0) + 1 FROM CAJAINGRESOS )" & vbCrLf & _
            "INSERT INTO CAJAINGRESOS(CODINGRESO, TIPOINGRESO, CODUSUARIO, CODEMPRESA, NUMCAJA, CODMONEDA, " & _
            "COTIZACION1, COTIZACION2, VUELTO, FECINGRESO, FECGRA, OBSERVACION, CODTURNO,NUMAPERTURA) " & _
            "VALUES(@CODIGO, 0, " & codUsuario & ", " & codEmpresa & ", " & numCaja & ", " & codMoneda & ", " & _
            cotizacion1 & ", " & cotizacion2 & ", " & vuelto & ", @PFECHAVENTA, GETDATE(), '', " & codTurno & "," & NUMAPERTURA & ") " & vbCrLf & _
            "INSERT INTO CAJAFACTURASCOBRADAS(CODINGRESO, CODVENTA) VALUES(@CODIGO, " & codVenta & ") " & _
            "SELECT @CODIGO AS CODIGO "
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@PFECHAVENTA", fechaVenta)
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            If dr.HasRows Then
                dr.Read()
                codCobranza = dr.Item("CODIGO")
                dr.Close()
            End If

            sql = ""
            Dim cot1, cot2, impor, cuota, vencimiento As String
            Dim linea As Integer

            Dim rowFormaCobro As DataRow


            cot1 = cotizacion1
            cot2 = cotizacion2
            ' The amount collected is exenta + gravada + iva − descuento, with each part parsed by
            ' CDec in the current culture, for example 0 + 90909 + 9091 − 0 = 100000. The result
            ' is turned back into text before the separator conversion.
            impor = CDec(total_exenta) + CDec(total_gravada) + CDec(total_iva) - CDec(total_descuento)
            cot1 = cot1.Replace(".", "")
            cot1 = cot1.Replace(",", ".")
            cot2 = cot2.Replace(".", "")
            cot2 = cot2.Replace(",", ".")
            impor = impor.Replace(".", "")
            impor = impor.Replace(",", ".")
            sql = ""
            ' A single forma cobro row covers the whole total, with CODFORMACOBRO, CODFORCOBRO and
            ' CODMONEDA all fixed at 1. The command still carries @PFECHAVENTA from the previous
            ' batch, which this statement does not reference.
            sql = "INSERT INTO CAJAFORMACOBRO(CODFORMACOBRO, CODINGRESO, CODFORCOBRO, CODMONEDA, COTIZACION1, COTIZACION2, IMPORTE) " & _
                  "VALUES(1, " & codCobranza & ", 1, 1, " & cot1 & ", " & cot2 & ", " & impor & ") "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' The audit entry is written through the same cmd, so it is committed or rolled back
            ' together with the sale. The descriptive texts are fetched by
            ' funcion.Descripcion_Tabla calls while the argument list is built.
            auditoria.InsertarMovimiento("Ventas", _
                                         funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSucursal, codEmpresa), _
                                         funcion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codComprobante, codEmpresa) & "  ", _
                                         numVentaReturn, _
                                         funcion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codMoneda, codEmpresa), _
                                         cotizacion1, cotizacion2, fechaVenta, Now.ToShortDateString, "CLIENTE : " & funcion.Descripcion_Tabla("RTRIM(APELLIDO) + ' ' + RTRIM(NOMBRE)", "CLIENTES", "CODCLIENTE", codCliente, codEmpresa), _
                                         importeCobranza, detalles.Rows.Count, 1, 0, 0, codUsuario, codEmpresa, cmd)

            ' Commit is reached only when every batch and the audit call succeeded; any exception
            ' before it jumps to the Catch.
            myTrans.Commit()
        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                ' Rolling back by the name given to BeginTransaction undoes the whole transaction.
                ' Only a SqlException thrown by Rollback itself is caught, and the method returns
                ' 0 in both branches.
                myTrans.Rollback("insertarventas")
            Catch ex2 As SqlClient.SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return 0
                End If
            End Try

            Return 0
        Finally
            ' Runs on every exit, including the early one for a missing timbrado.
            ser.Cerrar(sqlc)
        End Try

        ' Reached only after Commit, and hands the caller the new CODVENTA.
        Return codVenta

    End Function
    ''' <summary>
    ''' Reads one column of PRODUCTOS for the product whose trimmed CODIGOBARRA equals the given
    ''' code. campo is spliced into the SELECT as SQL text, so it can name any column or expression
    ''' of PRODUCTOS. The command runs with whatever connection and transaction cmd holds at the
    ''' time. It returns the first column of the first row, or Nothing when no product matches.
    ''' </summary>
    Private Function ValorProducto(ByVal campo As String, ByVal codigoBarra As String) As Object
        cmd.Parameters.Clear()
        ' The collection is cleared before so earlier parameters do not travel with the lookup,
        ' and again after so the caller starts from an empty collection.
        cmd.Parameters.AddWithValue("@PCODIGOBARRA", If(codigoBarra, ""))
        cmd.CommandText = "SELECT " & campo & " FROM PRODUCTOS WHERE RTRIM(CODIGOBARRA) = @PCODIGOBARRA"
        Dim valor As Object = cmd.ExecuteScalar()
        cmd.Parameters.Clear()
        Return valor
    End Function
    ''' <summary>
    ''' Saves a wholesale sale. It writes a header with vehicle, driver, purchase order and freight,
    ''' a detail line built entirely from values in detalles, and one receivable cuota per row of
    ''' detcobranza. When modalidad is "0" it also records a cash ingreso with each payment line,
    ''' cheques, card payments and credit notes; each card payment becomes a separate sale with its
    ''' own cuotas. Linked presupuestos are recorded in either case. Returns the new CODVENTA, or 0
    ''' on failure.
    ''' </summary>
    Public Function Insertar_Mayorista(ByVal codMoneda As Long, _
                                      ByVal codUsuario As Long, _
                                      ByVal codEmpresa As Long, _
                                      ByVal codSucursal As Integer, _
                                      ByVal numsucursal As String, _
                                      ByVal codCliente As Long, _
                                      ByVal codComprobante As Integer, _
                                      ByVal numVenta As String, _
                                      ByVal numVentaTimbrado As String, _
                                      ByVal fechaVenta As Date, _
                                      ByVal cotizacion1 As String, _
                                      ByVal cotizacion2 As String, _
                                      ByVal total_exenta As String, _
                                      ByVal total_gravada As String, _
                                      ByVal total_iva As String, _
                                      ByVal total_descuento As String, _
                                             ByVal porcendescuento As String, _
                                      ByVal codvendedor As Integer, _
                                      ByVal estado As Integer, _
                                      ByVal tipoVenta As String, _
                                      ByVal detalles As DataTable, _
                                      ByVal detcobranza As DataTable, _
                                      ByVal modalidad As String, _
                                      ByVal DirEnvio As String, _
                                      ByVal codigo_ip As String, _
                                      ByVal numCaja As Long, _
                                      ByVal vuelto As String, _
                                      ByRef dtFormaCobro As DataTable, _
                                      ByRef dtCheque As DataTable, _
                                      ByVal dtTarjeta As DataTable, _
                                      ByVal dtNotaCredito As DataTable, _
                                      ByVal dtPresupuestoVenta As DataTable, _
                                      ByVal codTurno As Long, _
                                      ByVal importedescontado As String, _
                                      ByVal ClienteFactura As String, ByVal NUMAPERTURA As Long, _
                                      ByVal sucursaltimbrado As String, _
                                      ByVal expedicion As String, _
                                             ByVal nroTimbrado As String, _
                                             ByVal CodVehiculo As Long, _
                                             ByVal CodChofer As Long, _
                                             ByVal CodOrdenCompra As Long, _
                                             ByVal ImporteFlete As String _
                                      ) As Long

        ser.Abrir(sqlc)
        Me.myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "insertarventas")
        cmd.Connection = sqlc
        cmd.Transaction = Me.myTrans

        Dim codVenta As Long
        Dim codCobranza As Long
        Dim numVentaReturn As String
        Dim impor As String
        Dim costo As String
        Dim cantidad, porcenIVA, porcenDesc, porcenCom As String
        Dim precioVentaBruto, precioVentaNeto, precioVentaLista As String
        Dim costopromedio As Long
        Dim codAuditoria As Long
        Dim porcen As Decimal = 100
        Dim rowproducto As DataRow
        Dim totalIva As Decimal = 0
        If ClienteFactura = "0" Then
            ClienteFactura = "NULL"
        End If
        ' Freight is converted from display format up front because it is spliced into the header
        ' INSERT; "1.500,75" becomes "1500.75".
        ImporteFlete = ImporteFlete.Replace(".", "")
        ImporteFlete = ImporteFlete.Replace(",", ".")

        Try


            sql = ""
            Dim timbrado As String
            ' When funcion.Validar_Tabla gives a value above 0 for this comprobante in
            ' VENTASCONFIG, the timbrado passed by the caller is used. Otherwise the timbrado is
            ' read from the DETPC row for this comprobante, sucursal and IP.
            If funcion.Validar_Tabla("RANGOTICKET", "VENTASCONFIG", "RANGOTICKET ", codComprobante, codEmpresa) > 0 Then
                timbrado = nroTimbrado
            Else
                timbrado = funcion.Descripcion_Tabla("NROTIMBRADO", "DETPC", "CODCOMPROBANTE = " & codComprobante & " AND CODSUCURSAL = " & codSucursal & " AND IP", codigo_ip, codEmpresa)
            End If

            ' Same numbering batch as in Insertar, except that the duplicate check matches
            ' NUMVENTA, sucursal and comprobante without the timbrado. A number already used under
            ' any timbrado is therefore skipped. tipoVenta is stored as given, and the extra
            ' columns hold CodVehiculo, CodChofer, CodOrdenCompra and the converted freight.
            sql = "DECLARE @EXISTE NUMERIC(18), " & vbCrLf & _
                "@CONDICION INTEGER, " & vbCrLf & _
                "@TIMBRADO VARCHAR(25), " & vbCrLf & _
                "@NUMEROCOMPROBANTE VARCHAR(20), " & vbCrLf & _
                "@NUMEROCOMPROBANTE1 AS VARCHAR(20), " & vbCrLf & _
                "@NUMORDEN NUMERIC(18), " & vbCrLf & _
                "@CODIGO AS NUMERIC(18), " & vbCrLf & _
                "@NUMSUCURSAL AS CHAR(3) " & vbCrLf & _
                "SET @CODIGO = (SELECT ISNULL(MAX(CODVENTA), 0) + 1 FROM VENTAS) " & vbCrLf & _
                "SET @NUMSUCURSAL = @PNUMSUCURSAL" & vbCrLf & _
                "SET @CONDICION = 10 " & vbCrLf & _
                "SET @TIMBRADO = " & timbrado & vbCrLf & _
                "SET @NUMORDEN = (SELECT ISNULL(D.ULTIMO + 1,1) AS ULTIMO FROM DETPC D " & vbCrLf & _
                "WHERE D.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
                "AND D.CODSUCURSAL = " & codSucursal & " " & vbCrLf & _
                "AND D.IP = @PIP " & vbCrLf & _
                "AND D.CODCOMPROBANTE = " & codComprobante & ") " & vbCrLf & _
                "WHILE @CONDICION = 10 " & vbCrLf & _
                vbTab & "BEGIN " & vbCrLf & _
                "       SET @NUMEROCOMPROBANTE1 = @PSUCURSALTIMBRADO + @PEXPEDICION + REPLICATE('0', 7 - LEN(@NUMORDEN)) + RTRIM(@NUMORDEN) " & vbCrLf & _
                vbTab & vbTab & "SELECT @EXISTE=ISNULL(MAX(CODVENTA),0) FROM VENTAS " & vbCrLf & _
                "       WHERE NUMVENTA = @NUMEROCOMPROBANTE1  " & vbCrLf & _
                "       AND CODSUCURSAL = " & codSucursal & " " & vbCrLf & _
                "       AND CODCOMPROBANTE = " & codComprobante & " " & vbCrLf & _
                vbTab & vbTab & "IF @EXISTE = 0 " & vbCrLf & _
                vbTab & vbTab & vbTab & "BEGIN " & vbCrLf & _
                vbTab & vbTab & vbTab & vbTab & "SET @NUMEROCOMPROBANTE = @NUMEROCOMPROBANTE1 " & vbCrLf & _
                vbTab & vbTab & vbTab & vbTab & "SET @CONDICION = 20 " & vbCrLf & _
                vbTab & vbTab & vbTab & "END " & vbCrLf & _
                vbTab & vbTab & "ELSE " & vbCrLf & _
                vbTab & vbTab & vbTab & "BEGIN " & vbCrLf & _
                vbTab & vbTab & vbTab & vbTab & "SET @NUMORDEN = @NUMORDEN + 1 " & vbCrLf & _
                vbTab & vbTab & vbTab & "END " & vbCrLf & _
                vbTab & "END " & vbCrLf & _
            "INSERT INTO VENTAS(CODVENTA, CODMONEDA, CODUSUARIO, CODEMPRESA, CODSUCURSAL, " & vbCrLf & _
            "CODCLIENTE, CODCOMPROBANTE, NUMVENTA, NUMVENTATIMBRADO, FECHAVENTA, PORCENTAJEDESCUENTO, CODVENDEDOR, TIPOVENTA, " & vbCrLf & _
            "COTIZACION1, COTIZACION2, MODALIDADPAGO,TOTALEXENTA, TOTALGRAVADA, TOTALIVA, TOTALDESCUENTO, ESTADO, FECGRA, DIRENVIO,  " & vbCrLf & _
            "IMPORTEDESCONTADO, NUMCAJA, CODTURNO, CODCLIENTEFACTURA,NUMAPERTURA, NROTIMBRADO, CODVEHICULO, " & _
            "CODCHOFER, CODORDENCOMPRA, IMPORTEFLETE) " & vbCrLf & _
            "VALUES (@CODIGO," & codMoneda & ", " & codUsuario & ", " & vbCrLf & _
            codEmpresa & ", " & codSucursal & ", " & codCliente & ", " & vbCrLf & _
            codComprobante & ", @NUMEROCOMPROBANTE1, @NUMORDEN, @PFECHAVENTA, " & vbCrLf & _
            porcendescuento & ", " & codvendedor & ", " & tipoVenta & ", " & vbCrLf & _
            cotizacion1 & ", " & cotizacion2 & ", @PMODALIDAD, " & vbCrLf & _
            total_exenta & ", " & total_gravada & ", " & total_iva & ", " & vbCrLf & _
            total_descuento & ", " & estado & ", GETDATE(), @PDIRENVIO, " & importedescontado & ",  " & vbCrLf & _
            numCaja & ", " & codTurno & ", " & ClienteFactura & "," & NUMAPERTURA & ", RTRIM(@TIMBRADO), " & vbCrLf & _
            CodVehiculo & "," & CodChofer & "," & CodOrdenCompra & ", " & ImporteFlete & ") " & vbCrLf & _
            "UPDATE DETPC SET ULTIMO =  @NUMORDEN " & vbCrLf & _
            "WHERE IP = @PIP AND CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
            "AND CODSUCURSAL = " & codSucursal & " AND CODCOMPROBANTE = " & codComprobante & " " & vbCrLf & _
            "SELECT @CODIGO AS CODIGO, @NUMEROCOMPROBANTE AS NUMERO "
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@PNUMSUCURSAL", If(numsucursal, ""))
            cmd.Parameters.AddWithValue("@PIP", If(codigo_ip, ""))
            cmd.Parameters.AddWithValue("@PSUCURSALTIMBRADO", If(sucursaltimbrado, ""))
            cmd.Parameters.AddWithValue("@PEXPEDICION", If(expedicion, ""))
            cmd.Parameters.AddWithValue("@PMODALIDAD", If(modalidad, ""))
            cmd.Parameters.AddWithValue("@PDIRENVIO", If(DirEnvio, ""))
            cmd.Parameters.AddWithValue("@PFECHAVENTA", fechaVenta)
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            If dr.HasRows Then
                dr.Read()
                codVenta = dr.Item("CODIGO")
                numVentaReturn = dr.Item("NUMERO")
                dr.Close()
            End If
            ' Cleared so the detail batch starts with no leftover parameters; @PFECHAVENTA is
            ' added back once the loop has built the batch.
            cmd.Parameters.Clear()

            sql = "DECLARE @CODPRODUCTO NUMERIC(18), @CODSUCURSAL NUMERIC(18) " & vbCrLf
            For i = 0 To detalles.Rows.Count - 1

                ' Every detail value comes from columns of detalles that the caller has already
                ' computed, converted from display format. Unlike Insertar, no PRODUCTOS lookups
                ' run inside this transaction.
                cantidad = detalles.Rows(i).Item("Cantidad")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")

                precioVentaBruto = detalles.Rows(i).Item("PrecioVentaBruto")
                precioVentaBruto = precioVentaBruto.Replace(".", "")
                precioVentaBruto = precioVentaBruto.Replace(",", ".")

                precioVentaNeto = detalles.Rows(i).Item("PrecioVentaNeto")
                precioVentaNeto = precioVentaNeto.Replace(".", "")
                precioVentaNeto = precioVentaNeto.Replace(",", ".")

                precioVentaLista = detalles.Rows(i).Item("PrecioVentaLista")
                precioVentaLista = precioVentaLista.Replace(".", "")
                precioVentaLista = precioVentaLista.Replace(",", ".")

                costo = detalles.Rows(i).Item("CostoPromedio")
                costo = costo.Replace(".", "")
                costo = costo.Replace(",", ".")
                Dim ultimocosto As String
                ultimocosto = detalles.Rows(i).Item("UltimoCosto")
                ultimocosto = ultimocosto.Replace(".", "")
                ultimocosto = ultimocosto.Replace(",", ".")

                porcenIVA = detalles.Rows(i).Item("PorIva")
                porcenIVA = porcenIVA.Replace(".", "")
                porcenIVA = porcenIVA.Replace(",", ".")

                porcenDesc = detalles.Rows(i).Item("PorDesc")
                porcenDesc = porcenDesc.Replace(".", "")
                porcenDesc = porcenDesc.Replace(",", ".")

                porcenCom = detalles.Rows(i).Item("PorcenComi")
                porcenCom = porcenCom.Replace(".", "")
                porcenCom = porcenCom.Replace(",", ".")
                ' The stored line amount is the Exenta cell when it is above 0, otherwise the
                ' Gravada cell. A line with 0 in both stores the 0 from Gravada.
                If detalles.Rows(i).Item("Exenta") > 0 Then
                    importeLinea = detalles.Rows(i).Item("Exenta")
                    importeLinea = importeLinea.Replace(".", "")
                    importeLinea = importeLinea.Replace(",", ".")
                Else
                    importeLinea = detalles.Rows(i).Item("Gravada")
                    importeLinea = importeLinea.Replace(".", "")
                    importeLinea = importeLinea.Replace(",", ".")
                End If

                ' IMPORTEDESCUENTO is written as NULL for every wholesale line.
                Dim importedesc As String = "NULL"

                ' Same per-line SQL as in Insertar, except that the product code and the line
                ' currency come from the CodProducto and CodMonedaProducto cells instead of
                ' lookups and fixed values. Stock is reduced, or a negative PRODUCTOSUCURSAL row
                ' is created, in the same way.
                sql = sql & "SET @CODPRODUCTO = " & detalles.Rows(i).Item("CodProducto") & _
                    " " & vbCrLf & "SET @CODSUCURSAL = " & codSucursal & " " & vbCrLf & _
                    "INSERT INTO VENTASDETALLE(CODPRODUCTO, CODVENTA, CODMONEDA, CANTIDADVENTA, " & _
                    "PRECIOVENTABRUTO, PRECIOVENTANETO, PRECIOVENTALISTA, COSTOPROMEDIO,COSTOULTIMO, IVA, [DESC], PORCENCOMI, LINEANUMERO, IMPORTELINEA, IMPORTEDESCUENTO) " & _
                    "VALUES (@CODPRODUCTO, " & codVenta & ", " & detalles.Rows(i).Item("CodMonedaProducto") & ", " & cantidad & ", " & precioVentaBruto & ", " & _
                    precioVentaNeto & ", " & precioVentaLista & ", " & costo & ", " & ultimocosto & ", " & porcenIVA & ", " & _
                    porcenDesc & ", " & porcenCom & ", " & i & ", " & _
                    importeLinea & ", " & importedesc & ")" & vbCrLf & _
                    "IF EXISTS(SELECT CODPRODUCTO FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL) " & vbCrLf & _
                        "BEGIN  " & _
                              "  UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - " & cantidad & _
                              "    WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL END " & vbCrLf & _
                    "ELSE BEGIN  " & _
                              "  INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO, CODSUCURSAL, CANTIDAD,  " & _
                              "  STOCKINICIAL, ULTIMOINVENTARIO,FECGRA)  " & _
                              "  VALUES(@CODPRODUCTO,@CODSUCURSAL,- " & cantidad & ", 0, @PFECHAVENTA, GETDATE()) END " & vbCrLf

            Next
            cmd.Parameters.AddWithValue("@PFECHAVENTA", fechaVenta)
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()


            sql = ""
            ' Each cuota becomes one FACTURACOBRAR row with SALDOCUOTA starting equal to
            ' IMPORTECUOTA. VENCIMIENTO is placed between quotes as text, so its string form must
            ' be one the server can convert to a date. After the loop impor holds the last cuota's
            ' amount, and that value goes to the audit call.
            For i = 0 To detcobranza.Rows.Count - 1
                impor = detcobranza.Rows(i).Item("Importe")
                impor = impor.Replace(".", "")
                impor = impor.Replace(",", ".")
                sql = ""

                sql = "INSERT INTO FACTURACOBRAR(CODVENTA, CODNUMEROCUOTA, CODUSUARIO, CODEMPRESA, " & _
                "FECHAVCTO, IMPORTECUOTA, SALDOCUOTA, FECGRA) VALUES (" & codVenta & ", " & detcobranza.Rows(i).Item("CUOTA") & ", " & codUsuario & ", " & codEmpresa & ", '" & detcobranza.Rows(i).Item("VENCIMIENTO") & "', " & impor & ", " & impor & ", GETDATE()) "
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

            Next

            ' Only modalidad "0" creates the cash ingreso and its payment detail; any other value
            ' skips straight to the presupuesto links.
            If modalidad = "0" Then
                vuelto = vuelto.Replace(".", "")
                vuelto = vuelto.Replace(",", ".")

                sql = ""
                ' Same ingreso batch as in Insertar: the next CODINGRESO by MAX+1, TIPOINGRESO 0,
                ' the link to the sale, and the new code returned through the reader.
                sql = "DECLARE @CODIGO NUMERIC(18) SET @CODIGO = (SELECT ISNULL(MAX(CODINGRESO),0) + 1 FROM CAJAINGRESOS )" & vbCrLf & _
                "INSERT INTO CAJAINGRESOS(CODINGRESO, TIPOINGRESO, CODUSUARIO, CODEMPRESA, NUMCAJA, CODMONEDA, " & _
                "COTIZACION1, COTIZACION2, VUELTO, FECINGRESO, FECGRA, OBSERVACION, CODTURNO,NUMAPERTURA) " & _
                "VALUES(@CODIGO, 0, " & codUsuario & ", " & codEmpresa & ", " & numCaja & ", " & codMoneda & ", " & _
                cotizacion1 & ", " & cotizacion2 & ", " & vuelto & ", @PFECHAVENTA, GETDATE(), '', " & codTurno & "," & NUMAPERTURA & ") " & vbCrLf & _
                "INSERT INTO CAJAFACTURASCOBRADAS(CODINGRESO, CODVENTA) VALUES(@CODIGO, " & codVenta & ") " & _
                "SELECT @CODIGO AS CODIGO "
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@PFECHAVENTA", fechaVenta)
                cmd.CommandText = sql

                dr = cmd.ExecuteReader
                If dr.HasRows Then
                    dr.Read()
                    codCobranza = dr.Item("CODIGO")
                    dr.Close()
                End If


                sql = ""
                Dim cot1, cot2, importe As String
                Dim linea As Integer
                Dim rowFC As DataRow
                ' One CAJAFORMACOBRO row is written per dtFormaCobro row, and its LINEA cell
                ' becomes CODFORMACOBRO. That value is the key the cheque, card and credit note
                ' rows below use to point back at their payment line.
                For i = 0 To dtFormaCobro.Rows.Count - 1
                    cot1 = dtFormaCobro.Rows(i).Item("cotizacion1")
                    cot2 = dtFormaCobro.Rows(i).Item("cotizacion2")
                    importe = dtFormaCobro.Rows(i).Item("importeformacobro")

                    cot1 = cot1.Replace(".", "")
                    cot1 = cot1.Replace(",", ".")
                    cot2 = cot2.Replace(".", "")
                    cot2 = cot2.Replace(",", ".")
                    importe = importe.Replace(".", "")
                    importe = importe.Replace(",", ".")

                    sql = ""
                    sql = "INSERT INTO CAJAFORMACOBRO(CODFORMACOBRO, CODINGRESO, CODFORCOBRO, CODMONEDA, " & _
                          "COTIZACION1, COTIZACION2, IMPORTE) " & _
                          "VALUES(" & dtFormaCobro.Rows(i).Item("LINEA") & ", " & codCobranza & ", " & dtFormaCobro.Rows(i).Item("CODFORCOBRO") & _
                          ", " & dtFormaCobro.Rows(i).Item("CODMONEDA") & ", " & cot1 & ", " & cot2 & ", " & importe & ") "
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                Next
                '-----------------Cheque-------------------------
                '--------------------------------------------------
                sql = ""
                ' Each cheque row names its payment line in linea. Rows.Find looks that line up by
                ' dtFormaCobro's primary key, so the table must have one. Currency, cotizaciones
                ' and amount come from the payment line, not from the cheque row. A linea with no
                ' match leaves rowFC as Nothing, the next access throws, and the whole sale rolls
                ' back.
                For i = 0 To dtCheque.Rows.Count - 1
                    linea = dtCheque.Rows(i).Item("linea")
                    rowFC = dtFormaCobro.Rows.Find(linea)
                    cot1 = rowFC.Item("cotizacion1")
                    cot2 = rowFC.Item("cotizacion2")
                    importe = rowFC.Item("importeformacobro")

                    cot1 = cot1.Replace(".", "")
                    cot1 = cot1.Replace(",", ".")
                    cot2 = cot2.Replace(".", "")
                    cot2 = cot2.Replace(",", ".")
                    importe = importe.Replace(".", "")
                    importe = importe.Replace(",", ".")

                    sql = ""
                    sql = "INSERT INTO CAJACHEQUESRECIBIDOS(CODFORMACOBRO, CODINGRESO, CODBANCO, NUMCHEQUE, CODMONEDA, " & _
                          "CODSUCURSAL, CODESTADO, CODUSUARIO, CODEMPRESA, FECHAVCTO, IMPORTE, COTIZACION1, " & _
                          "COTIZACION2, FECGRA, LIBRADOR) VALUES(" & linea & ", " & codCobranza & ", " & dtCheque.Rows(i).Item("CODBANCO") & ", @PNUMCHEQUE, " & _
                          rowFC.Item("CODMONEDA") & ", " & codSucursal & ", " & dtCheque.Rows(i).Item("CODESTADO") & ", " & codUsuario & ", " & codEmpresa & ", '" & dtCheque.Rows(i).Item("VENCIMIENTO") & "', " & importe & ", " & cot1 & ", " & _
                          cot2 & ", GETDATE(), @PLIBRADOR) "
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@PNUMCHEQUE", dtCheque.Rows(i).Item("NUMERO").ToString)
                    cmd.Parameters.AddWithValue("@PLIBRADOR", dtCheque.Rows(i).Item("LIBRADOR").ToString)
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                Next

                '-----------------Tarjeta----------------------------

                sql = ""
                ' Each card payment is stored in CAJATARJETAS with ESTADO 0. It is then turned
                ' into a separate sale owed by the card's configured customer, with its own
                ' cuotas.
                For i = 0 To dtTarjeta.Rows.Count - 1
                    linea = dtTarjeta.Rows(i).Item("linea")
                    rowFC = dtFormaCobro.Rows.Find(linea)
                    cot1 = rowFC.Item("cotizacion1")
                    cot2 = rowFC.Item("cotizacion2")
                    importe = rowFC.Item("importeformacobro")

                    cot1 = cot1.Replace(".", "")
                    cot1 = cot1.Replace(",", ".")
                    cot2 = cot2.Replace(".", "")
                    cot2 = cot2.Replace(",", ".")
                    importe = importe.Replace(".", "")
                    importe = importe.Replace(",", ".")

                    sql = " "
                    sql = "INSERT CAJATARJETAS(CODFORMACOBRO, CODINGRESO, CODTARJETA, NUMTARJETA, " & _
                          "IMPORTE, ESTADO, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(" & linea & ", " & _
                          codCobranza & ", " & dtTarjeta.Rows(i).Item("CODTARJETA") & ", @PNUMTARJETA, " & _
                          importe & ", 0, " & rowFC.Item("CODMONEDA") & ", " & cot1 & ", " & cot2 & ") "
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@PNUMTARJETA", dtTarjeta.Rows(i).Item("NUMERO").ToString)
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                    Dim codigoVentaTarjeta As Long

                    ' The card sale code is MAX(CODVENTA)+1 read inside this transaction, so the
                    ' main sale already counts. With main sale 500 the first card gets 501, and
                    ' the second gets 502 once 501 has been inserted.
                    sql = "SELECT MAX(CODVENTA) AS maximo " & _
                    "FROM VENTAS "
                    cmd.CommandText = sql
                    dr = cmd.ExecuteReader
                    If dr.HasRows Then
                        dr.Read()
                        codigoVentaTarjeta = dr.Item("MAXIMO") + 1
                        dr.Close()
                    End If


                    Dim codigoCliente As Long
                    ' The card sale is billed to the CODCLIENTE configured for this card in
                    ' TIPOTARJETA, under the comprobante whose NUMTIPOCOMPRO is 'TAR'.
                    sql = "SELECT CODCLIENTE FROM TIPOTARJETA WHERE CODTARJETA = " & dtTarjeta.Rows(i).Item("CODTARJETA") & _
                    " AND CODEMPRESA = " & codEmpresa & " "
                    cmd.CommandText = sql
                    dr = cmd.ExecuteReader
                    If dr.HasRows Then
                        dr.Read()
                        codigoCliente = dr.Item("CODCLIENTE")
                        dr.Close()
                    End If

                    Dim codigoComprobante As Long
                    sql = "SELECT CODCOMPROBANTE FROM TIPOCOMPROBANTE WHERE NUMTIPOCOMPRO = 'TAR' AND " & _
                          "CODEMPRESA = " & codEmpresa & " "
                    cmd.CommandText = sql
                    dr = cmd.ExecuteReader
                    If dr.HasRows Then
                        dr.Read()
                        codigoComprobante = dr.Item("CODCOMPROBANTE")
                    End If
                    dr.Close()

                    ' The card amount is split into gravada = amount / 1.1, rounded, and IVA = 10%
                    ' of that rounded gravada. For 110000 this gives 100000 and 10000; for 55000
                    ' it gives 50000 and 5000.
                    strImportegravada = Math.Round((rowFC.Item("ImporteFormaCobro") / 1.1), 0)
                    strImportegravada = strImportegravada.Replace(".", "")
                    strImportegravada = strImportegravada.Replace(",", ".")

                    striva = Math.Round(((Math.Round((rowFC.Item("ImporteFormaCobro") / 1.1), 0) * 10) / 100), 0)

                    ' The card sale number is the caller's numVenta with the 1-based card position
                    ' appended as text, so "1234" with the first card becomes "12341".
                    Dim numeroventatarjeta As String = numVenta & (i + 1)

                    ' The card sale carries MODALIDADPAGO 1, TOTALEXENTA 0, TOTALDESCUENTO 0,
                    ' ESTADO 5 and CODVENTAPERTENECE set to the main sale. DsRecorrerCodigo and
                    ' DsRecorrerDescripcion skip ESTADO 5 rows. Eliminar and DsVentasPertenece
                    ' find these sales through CODVENTAPERTENECE.
                    sql = "INSERT INTO VENTAS(CODVENTA, CODMONEDA, CODUSUARIO, CODEMPRESA, CODSUCURSAL, " & _
                          "CODCLIENTE, CODCOMPROBANTE, NUMVENTA, FECHAVENTA, PORCENTAJEDESCUENTO, " & _
                          "CODVENDEDOR, TIPOVENTA, COTIZACION1, COTIZACION2, MODALIDADPAGO, " & _
                          "TOTALEXENTA, TOTALGRAVADA, TOTALIVA, TOTALDESCUENTO, ESTADO, FECGRA, DIRENVIO, " & _
                          "CODVENTAPERTENECE) " & _
                          " VALUES (" & codigoVentaTarjeta & ", " & rowFC.Item("CODMONEDA") & ", " & codUsuario & ", " & codEmpresa & ", " & codSucursal & ", " & codigoCliente & ", " & codigoComprobante & ", '" & numeroventatarjeta & "', @PFECHAVENTA, " & porcendescuento & ", " & codvendedor & ", " & tipoVenta & ", " & cot1 & ", " & cot2 & _
                          ", 1, 0, " & strImportegravada & ", " & striva & ", 0, 5, GETDATE(), @PDIRENVIO, " & codVenta & ") "
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@PDIRENVIO", If(DirEnvio, ""))
                    cmd.Parameters.AddWithValue("@PFECHAVENTA", fechaVenta)
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()

                    Dim strImporte As String
                    Dim pagare As Decimal = 0
                    Dim totalCuotas As Decimal = 0
                    Dim cantidades As Decimal = 0
                    Dim cantidadCuotas As Integer = 0

                    ' Each cuota is the card amount divided by the number of cuotas, rounded to
                    ' whole units. A cuotas value of 0 makes the Decimal division throw, which
                    ' sends control to the Catch and rolls everything back.
                    cantidadCuotas = dtTarjeta.Rows(i).Item("cuotas")
                    pagare = CDec(rowFC.Item("ImporteFormaCobro"))
                    cantidades = Math.Round(pagare / cantidadCuotas, 0)
                    strImporte = cantidades
                    strImporte = strImporte.Replace(".", "")
                    strImporte = strImporte.Replace(",", ".")
                    Dim vencimien As String = dtTarjeta.Rows(i).Item("vencimiento")
                    ' Cuotas are numbered from 1. The due date starts at the row's vencimiento and
                    ' moves 30 days per cuota, or 31 when it falls on the 1st of a 31-day month.
                    ' So 1 January moves to 1 February, while 1 February moves to 3 March in a
                    ' non-leap year. The date is parsed and written back as text in the current
                    ' culture.
                    For tar As Integer = 1 To cantidadCuotas
                        sql = ""
                        sql = "INSERT INTO FACTURACOBRAR(CODVENTA, CODNUMEROCUOTA, CODUSUARIO, CODEMPRESA, " & _
                        "FECHAVCTO, IMPORTECUOTA, SALDOCUOTA, FECGRA) VALUES (" & codigoVentaTarjeta & ", " & tar & _
                        ", " & codUsuario & ", " & codEmpresa & ", '" & vencimien & "', " & _
                        strImporte & ", " & strImporte & ", GETDATE())"
                        cmd.CommandText = sql
                        cmd.ExecuteNonQuery()
                        If CDate(vencimien).Day = 1 Then
                            If DateTime.DaysInMonth(CDate(vencimien).Year, CDate(vencimien).Month) = 31 Then
                                vencimien = CDate(vencimien).AddDays(31)
                            Else
                                vencimien = CDate(vencimien).AddDays(30)
                            End If
                        Else
                            vencimien = CDate(vencimien).AddDays(30)
                        End If
                        totalCuotas = totalCuotas + cantidades
                    Next
                    ' Rounding can leave the cuota sum slightly off the card amount. The
                    ' difference is taken off the last cuota when the sum is too high and added to
                    ' cuota 1 when it is too low. For 100000 in 3 cuotas each is 33333 and the sum
                    ' 99999, so cuota 1 becomes 33334. For 200000 each is 66667 and the sum
                    ' 200001, so cuota 3 becomes 66666.
                    If Not pagare = totalCuotas Then
                        If totalCuotas > pagare Then
                            strImporte = totalCuotas - pagare
                            strImporte = strImporte.Replace(".", "")
                            strImporte = strImporte.Replace(",", ".")
                            sql = ""
                            sql = "UPDATE FACTURACOBRAR SET IMPORTECUOTA = IMPORTECUOTA - " & strImporte & ", " & _
                                  "SALDOCUOTA = SALDOCUOTA - " & strImporte & " WHERE CODVENTA = " & codigoVentaTarjeta & _
                                  " AND CODNUMEROCUOTA = " & cantidadCuotas & " "
                            cmd.CommandText = sql
                            cmd.ExecuteNonQuery()
                        Else
                            strImporte = pagare - totalCuotas
                            strImporte = strImporte.Replace(".", "")
                            strImporte = strImporte.Replace(",", ".")
                            sql = ""
                            sql = "UPDATE FACTURACOBRAR SET IMPORTECUOTA = IMPORTECUOTA + " & strImporte & ", " & _
                                  "SALDOCUOTA = SALDOCUOTA + " & strImporte & " WHERE CODVENTA = " & codigoVentaTarjeta & _
                                  " AND CODNUMEROCUOTA = 1 "
                            cmd.CommandText = sql
                            cmd.ExecuteNonQuery()
                        End If
                    End If
                Next
                '------------Nota de Credito---------------------
                '------------------------------------------
                Dim codNCredito As Long = funcion.Validar_Tabla("CODCOMPROBANTE", "TIPOCOMPROBANTE", "NCREDITO", 1, codEmpresa)
                sql = ""
                For i = 0 To dtNotaCredito.Rows.Count - 1
                    linea = dtNotaCredito.Rows(i).Item("linea")
                    rowFC = dtFormaCobro.Rows.Find(linea)
                    If codNCredito = 0 Then codNCredito = rowFC.Item("CODFORCOBRO")
                    cot1 = rowFC.Item("cotizacion1")
                    cot2 = rowFC.Item("cotizacion2")
                    importe = rowFC.Item("importeformacobro")

                    cot1 = cot1.Replace(".", "")
                    cot1 = cot1.Replace(",", ".")
                    cot2 = cot2.Replace(".", "")
                    cot2 = cot2.Replace(",", ".")
                    importe = importe.Replace(".", "")
                    importe = importe.Replace(",", ".")

                    sql = ""
                    ' Each credit note is recorded with ESTADO 0 against its payment line, taking
                    ' currency, cotizaciones and amount from that line. The note number goes in as
                    ' a parameter, which is cleared after each insert.
                    sql = "INSERT CAJANOTACREDITO(CODFORMACOBRO, CODINGRESO, CODCOMPROBANTE, NUMNOTACREDITO, " & _
                          "IMPORTE, ESTADO, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(" & linea & ", " & codCobranza & ", " & _
                          codNCredito & ", @PNUMNOTACREDITO, " & _
                          importe & ", 0, " & rowFC.Item("CODMONEDA") & ", " & cot1 & ", " & cot2 & ") "
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@PNUMNOTACREDITO", dtNotaCredito.Rows(i).Item("NUMERO").ToString)
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()

                Next
            End If

            '-------------Presupuestos-------------------------

            sql = ""
            ' Presupuestos are linked to the sale whatever the modalidad, with each row's
            ' CODPRESUPUESTOVENTA stored as CODPRESUPUESTO.
            For i = 0 To dtPresupuestoVenta.Rows.Count - 1
                sql = ""
                sql = "INSERT INTO VENTASPRESUPUESTO(CODVENTA, CODPRESUPUESTO) VALUES(" & _
                    codVenta & ", " & dtPresupuestoVenta.Rows(i).Item("CODPRESUPUESTOVENTA") & ")"
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next

            ' Same audit call as in Insertar, run on cmd inside the transaction; the amount passed
            ' is impor as it stands after the cuota loop.
            auditoria.InsertarMovimiento("Ventas", _
                                         funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSucursal, codEmpresa), _
                                         funcion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codComprobante, codEmpresa) & "  ", _
                                         numVentaReturn, _
                                         funcion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codMoneda, codEmpresa), _
                                         cotizacion1, cotizacion2, fechaVenta, Now.ToShortDateString, "CLIENTE : " & funcion.Descripcion_Tabla("RTRIM(APELLIDO) + ' ' + RTRIM(NOMBRE)", "CLIENTES", "CODCLIENTE", codCliente, codEmpresa), _
                                         impor, detalles.Rows.Count, 1, 0, 0, codUsuario, codEmpresa, cmd)

            myTrans.Commit()


        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                myTrans.Rollback("insertarventas")
            Catch ex2 As SqlClient.SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return 0
                End If
            End Try

            Return 0
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return codVenta

    End Function
    ''' <summary>
    ''' Deletes a sale in one transaction, together with everything the insert methods attach to it.
    ''' That covers the cash ingreso and its payment detail, the stock taken by each detail line,
    ''' the sale's cuotas, and any card sales hanging from it with their cuotas. It then removes the
    ''' presupuesto links, the detail lines and the header. Returns True after commit, or False on
    ''' any exception, without showing a message.
    ''' </summary>
    Public Function Eliminar(ByVal cod_venta As Long, _
                             ByVal codigo_sucursal As Long, _
                             ByVal detalles As DataTable, _
                             ByVal detcobranza As DataTable, _
                             ByVal codempresa As Long, _
                             ByVal codmoneda As Long, _
                             ByVal cotizacion1 As String, _
                             ByVal cotizacion2 As String, _
                             ByVal numero As String, _
                             ByVal codcomprobante As Long, _
                             ByVal codusuario As Long, _
                             ByVal fecha As String, _
                             ByVal importes As String, _
                             ByVal codcliente As Long _
                             ) As Boolean
        ser.Abrir(sqlc)
        Dim cantidad As String
        ' This local transaction shadows the myTrans field, so the field keeps whatever an earlier
        ' insert left in it.
        Dim myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarVentas")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            Dim codigoCobranza As Long
            ' The ingreso linked to this sale is found through CAJAFACTURASCOBRADAS. Every payment
            ' table is then cleared by that ingreso code, with the rows that hang from the ingreso
            ' removed before the ingreso row itself.
            codigoCobranza = funcion.Validar_Tabla_Sin_Empresa("CODINGRESO", "CAJAFACTURASCOBRADAS", "CODVENTA", cod_venta)
            sql = ""
            sql = "DELETE FROM CAJACHEQUESRECIBIDOS WHERE CODINGRESO = " & codigoCobranza & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM CAJANOTACREDITO WHERE CODINGRESO = " & codigoCobranza & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM CAJATARJETAS WHERE CODINGRESO = " & codigoCobranza & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM CAJAFORMACOBRO WHERE CODINGRESO = " & codigoCobranza & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM CAJAFACTURASCOBRADAS WHERE CODINGRESO = " & codigoCobranza & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM CAJAINGRESOS WHERE CODINGRESO = " & codigoCobranza & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            ' Stock is restored by adding each line's quantity, converted from display format, to
            ' the existing PRODUCTOSUCURSAL row; no row is created when none exists. With an empty
            ' detalles the batch stays empty, ExecuteNonQuery throws on the empty CommandText, the
            ' whole deletion rolls back and False is returned.
            For i = 0 To detalles.Rows.Count - 1
                cantidad = detalles.Rows(i).Item("cantidad")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")

                sql = sql & " UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + " & _
                      cantidad & " WHERE CODSUCURSAL = " & codigo_sucursal & _
                      " AND CODPRODUCTO = " & detalles.Rows(i).Item("Codproducto") & " " & vbCrLf
            Next
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' The sale's own cuotas are deleted only when the caller passes cobranza rows.
            If detcobranza.Rows.Count > 0 Then
                sql = ""
                sql = "DELETE FROM FACTURACOBRAR WHERE CODVENTA = " & cod_venta & ""
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End If
            sql = ""
            ' Cuotas of the card sales are deleted through a join on CODVENTAPERTENECE before
            ' those sales are removed, because once the sales are gone the join would find
            ' nothing.
            sql = "DELETE FACTURACOBRAR " & _
                  " FROM FACTURACOBRAR FC, VENTAS V " & _
                  "  WHERE(FC.CODVENTA = V.CODVENTA) " & _
                  "  AND V.CODVENTAPERTENECE = " & cod_venta & ""
            cmd.CommandText = sql

            cmd.ExecuteNonQuery()
            sql = ""
            sql = "DELETE FROM VENTAS WHERE CODVENTAPERTENECE = " & cod_venta & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM VENTASPRESUPUESTO WHERE CODVENTA = " & cod_venta & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM VENTASDETALLE WHERE CODVENTA = " & cod_venta & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM VENTAS WHERE CODVENTA = " & cod_venta & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' This audit entry differs from the one in the insert paths only in its flags, passing
            ' 0, 0, 1 where those pass 1, 0, 0.
            auditoria.InsertarMovimiento("Ventas", _
                                         funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codempresa), _
                                         funcion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codcomprobante, codempresa) & "  ", _
                                         numero, funcion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codmoneda, codempresa), _
                                         cotizacion1, cotizacion2, fecha, Now.ToShortDateString, "CLIENTE : " & funcion.Descripcion_Tabla("RTRIM(APELLIDO) + ' ' + RTRIM(NOMBRE)", "CLIENTES", "CODCLIENTE", codcliente, codempresa), _
                                         importes, detalles.Rows.Count, 0, 0, 1, codusuario, codempresa, cmd)

            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("EliminarVentas")
            Catch ex2 As SqlClient.SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
    ''' <summary>
    ''' Changes either the sale date (tipo 0) or the seller (tipo 1) of one sale, then writes an
    ''' audit entry naming which field changed. Returns True after commit, or False on any
    ''' exception.
    ''' </summary>
    Public Function CambiarDatos(ByVal cod_venta As Long, _
                                 ByVal codigo_sucursal As Long, _
                                 ByVal codcomprobante As Long, _
                                 ByVal codempresa As Long, _
                                 ByVal numero As String, _
                                 ByVal codmoneda As Long, _
                                 ByVal cotizacion1 As String, _
                                 ByVal cotizacion2 As String, _
                                 ByVal fecha As String, _
                                 ByVal clientes As String, _
                                 ByVal importes As String, _
                                 ByVal codusuario As Long, _
                                 ByVal vendedor As Long, _
                                 ByVal fechanueva As String, _
                                 ByVal vendedornuevo As Long, _
                                 ByVal tipo As Integer _
                                 ) As Boolean
        ser.Abrir(sqlc)

        ' A local transaction again, rolled back by its name Cambiar in the Catch block.
        Dim myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "Cambiar")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans


        Try
            Dim tipos As String
            sql = ""
            ' For any tipo other than 0 or 1 the statement stays empty, so ExecuteNonQuery throws
            ' and the method returns False.
            If tipo = 0 Then
                sql = "UPDATE VENTAS SET FECHAVENTA = @PFECHA WHERE CODVENTA = " & cod_venta & " "
            ElseIf tipo = 1 Then
                sql = "UPDATE VENTAS SET CODVENDEDOR = " & vendedornuevo & " WHERE CODVENTA = " & cod_venta & " "
            End If
            cmd.Parameters.Clear()
            ' @PFECHA is added for both tipos, though only the date update uses it. The new date
            ' travels as text, so the server converts it using its own language and date format
            ' settings.
            cmd.Parameters.AddWithValue("@PFECHA", If(fechanueva, ""))
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()
            ' The audit label is FECHA for tipo 0 and VENDEDOR for anything else.
            If tipo = 0 Then
                tipos = "FECHA"
            Else
                tipos = "VENDEDOR"
            End If
            auditoria.InsertarMovimiento("Ventas", _
                                         funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codempresa), _
                                         funcion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codcomprobante, codempresa) & " CAMBIO DE DATOS EN LA FACTURA - TIPO " & tipos & " ", _
                                         numero, funcion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codmoneda, codempresa), _
                                         cotizacion1, cotizacion2, fecha, Now.ToShortDateString, "CAMBIO DE DATOS DE FACTURAS DEL CLIENTE : " & clientes, _
                                         importes, 0, 0, 0, 1, codusuario, codempresa, cmd)

            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("Cambiar")
            Catch ex2 As SqlClient.SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
#End Region

#Region "DataTables"

    ''' <summary>
    ''' Lists the codes of a company's sales, leaving out ESTADO 5 rows, such as the card sales
    ''' created by Insertar_Mayorista, and any sale present in VENTASEXPEDICION. A failure is
    ''' swallowed, so the table comes back with whatever Fill loaded, possibly nothing.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo_empresa As Long) As DataTable
        dtCodigo.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT CODVENTA AS CODVENTA FROM VENTAS WHERE CODEMPRESA = " & codigo_empresa & _
              " AND ESTADO <> 5 AND CODVENTA NOT IN (SELECT CODVENTA FROM VENTASEXPEDICION)"
        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Catch ex As Exception

        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCodigo
    End Function

    ''' <summary>
    ''' Loads one sale's header together with the names behind its codes. Inner joins to client,
    ''' currency, seller, sucursal, comprobante and user mean a sale missing any of these returns no
    ''' row. Ingreso, turno, billing client, vehicle, driver and purchase order are optional. ESTADO
    ''' 5 rows are never returned, and errors are swallowed.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As Long) As DataTable
        ser.Abrir(sqlc)
        dtDescripcion.Rows.Clear()
        sql = ""
        ' FECHAVENTA is returned as dd/mm/yyyy text (style 103). IMPORTECOBRO converts every
        ' payment line to the ingreso's first cotización: lines of 50000 at cotización 1 and 10 at
        ' 7000, with the ingreso at 1, give 50000 + 70000 = 120000. With no ingreso the subquery
        ' finds no rows and ISNULL yields 0.
        sql = "SELECT V.CODVENTA, V.CODCLIENTE, V.CODMONEDA, V.CODCOMPROBANTE, V.CODSUCURSAL, " & vbCrLf & _
        "CONVERT(VARCHAR(10), V.FECHAVENTA, 103) AS FECHAVENTA, V.TOTALEXENTA, V.TOTALGRAVADA, V.TOTALIVA, V.TOTALDESCUENTO, V.COTIZACION1, " & vbCrLf & _
        "V.COTIZACION2, V.NUMVENTA,ISNULL(RTRIM(V.NUMVENTATIMBRADO),'') AS NUMVENTATIMBRADO, V.FECGRA, V.TIPOVENTA, V.MODALIDADPAGO, V.CODVENDEDOR, " & vbCrLf & _
        "RTRIM(VD.NUMVENDEDOR) AS NUMVENDEDOR, RTRIM(VD.DESVENDEDOR) AS DESVENDEDOR, " & vbCrLf & _
        "RTRIM(C.NUMCLIENTE) AS NUMCLIENTE, (RTRIM(C.APELLIDO)+', ' + RTRIM(C.NOMBRE)) AS NOMBRECLIENTE, " & vbCrLf & _
        "RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, " & vbCrLf & _
        "RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, " & vbCrLf & _
        "RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, V.PORCENTAJEDESCUENTO, V.ESTADO, ISNULL(RTRIM(V.DIRENVIO), '') AS DIRENVIO, " & vbCrLf & _
        "ISNULL((SELECT SUM(CFC.IMPORTE * CFC.COTIZACION1) / CI.COTIZACION1 FROM CAJAFORMACOBRO CFC " & vbCrLf & _
        "WHERE CFC.CODINGRESO = CI.CODINGRESO), 0) AS IMPORTECOBRO, " & vbCrLf & _
        "ISNULL(CI.VUELTO, 0) AS VUELTO, ISNULL(RTRIM(TU.DESTURNO),'') AS DESTURNO,  " & vbCrLf & _
        "ISNULL(V.CODCLIENTEFACTURA,0) AS CODCLIENTEFACTURA, ISNULL(RTRIM(CLI.NUMCLIENTE),'') AS NUMCLIENTEFACTURA, " & vbCrLf & _
        "ISNULL(RTRIM(CLI.APELLIDO)+', ' + RTRIM(CLI.NOMBRE),'') AS NOMBRECLIENTEFACTURA, " & vbCrLf & _
        "ISNULL(VE.NUMVEHICULO,'') AS NUMVEHICULO,ISNULL(VE.DESVEHICULO,'') AS DESVEHICULO,ISNULL(CH.NUMCHOFER,'') AS NUMCHOFER, " & vbCrLf & _
        "ISNULL(CH.DESCHOFER,'') AS DESCHOFER,ISNULL(NUMORDENCOMPRA,NULL) AS NUMORDENCOMPRA, ISNULL(IMPORTEFLETE,0) AS IMPORTEFLETE " & vbCrLf & _
        "FROM VENTAS V INNER JOIN CLIENTES C ON V.CODCLIENTE = C.CODCLIENTE " & vbCrLf & _
        "INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA " & vbCrLf & _
        "INNER JOIN VENDEDOR VD ON V.CODVENDEDOR = VD.CODVENDEDOR " & vbCrLf & _
        "INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
        "INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
        "INNER JOIN USUARIO US ON V.CODUSUARIO = US.CODUSUARIO " & vbCrLf & _
        "LEFT OUTER JOIN CAJAFACTURASCOBRADAS CF ON V.CODVENTA = CF.CODVENTA " & vbCrLf & _
        "LEFT OUTER JOIN CAJAINGRESOS CI ON CF.CODINGRESO = CI.CODINGRESO " & vbCrLf & _
        "LEFT OUTER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf & _
        "LEFT OUTER JOIN CLIENTES CLI ON V.CODCLIENTEFACTURA = CLI.CODCLIENTE " & vbCrLf & _
        "LEFT OUTER JOIN VEHICULOS VE ON VE.CODVEHICULO = V.CODVEHICULO " & vbCrLf & _
        "LEFT OUTER JOIN CHOFERES CH ON CH.CODCHOFER = V.CODCHOFER " & vbCrLf & _
        "LEFT OUTER JOIN ORDENCOMPRA OC ON OC.CODORDENCOMPRA = V.CODORDENCOMPRA " & vbCrLf & _
        "WHERE V.CODVENTA = " & codigo_de_busqueda & " AND V.ESTADO <> 5"

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch ex As Exception

        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function
    ''' <summary>
    ''' Loads detail lines in LINEANUMERO order, from a sale when tipo is 0 and from a presupuesto
    ''' otherwise. Both forms include the product barcode, description, IVA coefficient and the
    ''' client's exento flag. The presupuesto form adds its currency and cotización and reports
    ''' COSTOPROMEDIO as 0. Because the table keeps its columns between calls, switching tipo leaves
    ''' the other form's extra columns in place, holding DBNull for the new rows.
    ''' </summary>
    Public Function DsRecorrerDetalle(ByVal codigo As Long, Optional ByVal tipo As Integer = 0) As DataTable
        ser.Abrir(sqlc)
        dtDetalle.Rows.Clear()
        sql = ""
        If tipo = 0 Then
            sql = "SELECT V.CODVENTA, V.CODPRODUCTO, V.CANTIDADVENTA AS CANTIDAD, ISNULL(V.COSTOPROMEDIO,0) AS COSTOPROMEDIO, " & _
                "V.PRECIOVENTABRUTO, V.PRECIOVENTANETO, V.PRECIOVENTALISTA, V.COSTOULTIMO, V.IVA, V.[DESC], " & _
                "V.PORCENCOMI, ISNULL(V.IMPORTELINEA,0) AS IMPORTELINEA, RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, ISNULL(RTRIM(P.DESPRODUCTO),'') AS DESPRODUCTO, " & _
                "P.CODMONEDA, P.CODIVA, I.COHEFICIENTE, V.CODSUCURSAL AS CODSUCURSAL, CL.CLIENTEEXENTO FROM VENTASDETALLE V " & _
                "INNER JOIN PRODUCTOS P ON V.CODPRODUCTO = P.CODPRODUCTO " & _
                "INNER JOIN IVA I ON P.CODIVA = I.CODIVA " & _
                "INNER JOIN VENTAS VE ON V.CODVENTA = VE.CODVENTA " & _
                "INNER JOIN CLIENTES CL ON VE.CODCLIENTE = CL.CODCLIENTE " & _
                "WHERE V.CODVENTA = " & codigo & " ORDER BY V.LINEANUMERO"
        Else
            sql = "SELECT PRE.CODPRESUPUESTO, PRE.CODPRODUCTO, " & _
            "PRE.CANTIDAD AS CANTIDAD, 0 AS COSTOPROMEDIO, PRE.PRECIOVENTABRUTO, " & _
            "PRE.PRECIOVENTANETO, PRE.PRECIOVENTALISTA, PRE.COSTOULTIMO,  " & _
            " ISNULL(PRE.IMPORTELINEA,0) AS IMPORTELINEA, PRE.IVA, " & _
            "PRE.DESCUENTO AS 'DESC', " & _
            "PRE.PORCENCOMI, PREV.CODMONEDA AS MONEDAPRESUPUESTO, PREV.COTIZACION1 AS COTIZACION, RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, ISNULL(RTRIM(P.DESPRODUCTO),'') AS DESPRODUCTO, " & _
            "P.CODMONEDA, P.CODIVA, I.COHEFICIENTE, CL.CLIENTEEXENTO FROM PRESUPUESTOVENTASDETALLE PRE " & _
            "INNER JOIN PRODUCTOS P ON PRE.CODPRODUCTO = P.CODPRODUCTO " & _
            "INNER JOIN IVA I ON P.CODIVA = I.CODIVA " & _
            "INNER JOIN PRESUPUESTOVENTAS PREV ON PRE.CODPRESUPUESTO = PREV.CODPRESUPUESTO " & _
            "INNER JOIN CLIENTES CL ON PREV.CODCLIENTE = CL.CODCLIENTE " & _
            "WHERE PRE.CODPRESUPUESTO = " & codigo & " ORDER BY PRE.LINEANUMERO"
        End If

        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtDetalle)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDetalle
    End Function

    ''' <summary>
    ''' Loads the payment lines of one ingreso ordered by CODFORMACOBRO, with the amount under
    ''' IMPORTEFORMACOBRO, the name Insertar_Mayorista reads from its dtFormaCobro argument. Fill
    ''' sets no primary key, and errors are swallowed.
    ''' </summary>
    Public Function DsRecorrerFormasCobro(ByVal CodigoIngreso As Long) As DataTable
        ser.Abrir(sqlc)
        dtFormaCobro.Rows.Clear()
        sql = ""
        sql = "SELECT FC.CODFORMACOBRO AS CODFORMACOBRO, FC.CODFORCOBRO AS CODFORCOBRO, RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO, " & _
              "FC.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS MONEDA, FC.IMPORTE AS IMPORTEFORMACOBRO, " & _
              "COTIZACION1 AS COTIZACION1, COTIZACION2 AS COTIZACION2 FROM CAJAFORMACOBRO FC " & _
              "INNER JOIN TIPOFORMACOBRO TF ON FC.CODFORCOBRO = TF.CODFORCOBRO " & _
              "INNER JOIN MONEDA M ON FC.CODMONEDA = M.CODMONEDA " & _
              "WHERE FC.CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtFormaCobro)
        Catch ex As Exception

        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtFormaCobro
    End Function


    ''' <summary>
    ''' Loads the cheques of one ingreso with bank code and name. The due date comes back as
    ''' dd/mm/yyyy text under VENCIMIENTO, and errors leave the table as Fill left it.
    ''' </summary>
    Public Function DsRecorrerCheque(ByVal CodigoIngreso As Long) As DataTable
        ser.Abrir(sqlc)
        dtCheque.Rows.Clear()
        sql = ""
        sql = "SELECT C.CODFORMACOBRO AS CODFORMACOBRO, C.CODBANCO AS CODBANCO, RTRIM(B.NUMBANCO) AS NUMBANCO, " & _
              "RTRIM(B.DESBANCO)AS DESBANCO, RTRIM(C.NUMCHEQUE) AS NUMCHEQUE, C.CODESTADO AS CODESTADO, " & _
              "RTRIM(C.LIBRADOR) AS LIBRADOR," & _
              "CONVERT(VARCHAR(10), C.FECHAVCTO, 103) AS VENCIMIENTO " & _
              "FROM CAJACHEQUESRECIBIDOS C INNER JOIN BANCO B ON C.CODBANCO = B.CODBANCO " & _
              "WHERE C.CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"


        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtCheque)
        Catch ex As Exception

        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCheque
    End Function
    ''' <summary>
    ''' Loads the card payments of one ingreso with the card type description and the trimmed card
    ''' number, ordered by payment line.
    ''' </summary>
    Public Function DsRecorrerTarjeta(ByVal CodigoIngreso As Long) As DataTable
        ser.Abrir(sqlc)
        dtTarjeta.Rows.Clear()
        sql = ""
        sql = "SELECT CT.CODFORMACOBRO AS CODFORMACOBRO, CT.CODTARJETA AS CODTARJETA, " & _
              "RTRIM(T.DESTARJETA) AS DESTARJETA, RTRIM(CT.NUMTARJETA) AS NUMTARJETA FROM CAJATARJETAS CT " & _
              "INNER JOIN TIPOTARJETA T ON CT.CODTARJETA = T.CODTARJETA " & _
              "WHERE CT.CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtTarjeta)
        Catch ex As Exception

        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtTarjeta
    End Function
    ''' <summary>
    ''' Loads the credit note numbers of one ingreso, each with the payment line it belongs to.
    ''' </summary>
    Public Function DsRecorrerNotaCredito(ByVal CodigoIngreso As Long) As DataTable
        ser.Abrir(sqlc)
        dtNotaCredito.Rows.Clear()
        sql = ""
        sql = "SELECT NC.CODFORMACOBRO, NC.NUMNOTACREDITO FROM CAJANOTACREDITO NC " & _
              "WHERE CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtNotaCredito)
        Catch ex As Exception

        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtNotaCredito
    End Function

    ''' <summary>
    ''' Builds a new table on every call, so earlier results stay untouched. There is no Catch, so a
    ''' query error reaches the caller after Finally has passed the connection to ser.Cerrar.
    ''' CODNUMEROCUOTA, IMPORTECUOTA and FECHAVCTO come back as CUOTA, IMPORTE and VENCIMIENTO, the
    ''' names Insertar_Mayorista reads from detcobranza.
    ''' </summary>
    Public Function DsRecorrerCuotas(ByVal codigo_venta As Long) As DataTable
        Dim dtCobranza As New DataTable("COBRANZA")
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT F.CODVENTA, F.CODNUMEROCUOTA AS CUOTA, F.IMPORTECUOTA AS IMPORTE, " & _
        "F.FECHAVCTO AS VENCIMIENTO, F.FECGRA FROM FACTURACOBRAR F " & _
        "WHERE F.CODVENTA = " & codigo_venta & " "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtCobranza)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCobranza
    End Function
    ''' <summary>
    ''' Lists the presupuestos linked to a sale through VENTASPRESUPUESTO, ordered by comprobante
    ''' abbreviation and then number; errors are shown to the user.
    ''' </summary>
    Public Function DsRecorrerPresupuestoVenta(ByVal codigo As Long) As DataTable
        ser.Abrir(sqlc)
        dtPresupuestoVenta.Rows.Clear()
        sql = ""
        sql = "SELECT P.CODPRESUPUESTO, T.CODCOMPROBANTE, RTRIM(T.NUMTIPOCOMPRO) AS COMPROBANTE, " & _
        "P.NUMPRESUPUESTO FROM VENTASPRESUPUESTO VP " & _
        "INNER JOIN PRESUPUESTOVENTAS P ON VP.CODPRESUPUESTO = P.CODPRESUPUESTO " & _
        "INNER JOIN TIPOCOMPROBANTE T ON P.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
        "WHERE VP.CODVENTA = " & codigo & " ORDER BY COMPROBANTE, NUMPRESUPUESTO"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtPresupuestoVenta)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtPresupuestoVenta
    End Function

    ''' <summary>
    ''' Loads description, currency, discount percentage, costs and IVA data of one product, reading
    ''' a NULL COSTOPP as 0. The inner join on DESCUENTOPRODUCTO means a product without a matching
    ''' discount row yields no row at all.
    ''' </summary>
    Public Function ProductoDatos(ByVal codigoProducto As Long) As DataTable
        ser.Abrir(sqlc)
        dtProducto.Rows.Clear()
        sql = ""
        sql = "SELECT RTRIM(DESPRODUCTO) AS DESPRODUCTO, CODMONEDA, PORCENTAJEDESCUENTO, " & _
        "COSTOANTERIOR, ULTIMOCOSTO, " & _
        "ISNULL(COSTOPP, 0) AS COSTOPP, " & _
        "I.PORCENTAJEIVA, I.COHEFICIENTE FROM PRODUCTOS P " & _
        "INNER JOIN IVA I ON P.CODIVA = I.CODIVA " & _
        "INNER JOIN DESCUENTOPRODUCTO D ON P.CODDESCUENTO = D.CODDESCUENTO " & _
        "WHERE CODPRODUCTO = " & codigoProducto & " "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtProducto)
        Catch ex As Exception

        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtProducto
    End Function
    ''' <summary>
    ''' Reads code, number and description columns named by the caller from any table, keeping the
    ''' company's rows whose ORDEN is 1. The names are spliced into the SELECT, and each trimmed
    ''' column is aliased back to its own name, so the result's column names match the arguments.
    ''' </summary>
    Public Function OrdenPrioridad(ByVal campo_Cod As String, _
                                   ByVal campo_Num As String, _
                                   ByVal campo_Des As String, _
                                   ByVal nombre_tabla As String, _
                                   ByVal valor_empresa As Long) As DataTable
        ser.Abrir(sqlc)
        dtPrioridad.Rows.Clear()
        sql = ""
        sql = "SELECT " & campo_Cod & " , RTRIM(" & campo_Num & ") AS " & campo_Num & "" & _
              " , RTRIM(" & campo_Des & ") AS  " & campo_Des & "" & _
              "  FROM " & nombre_tabla & _
              "  WHERE CODEMPRESA = " & valor_empresa & _
              "  AND ORDEN = 1"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtPrioridad)
        Catch ex As Exception

        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtPrioridad
    End Function
    ''' <summary>
    ''' Loads the price rows of one product by client type and priority, with PRECIOVENTA rounded to
    ''' whole units and NULL read as 0. A sucursal of 0 drops the sucursal filter and returns the
    ''' company's prices for every sucursal.
    ''' </summary>
    Public Function ProductoPrecio(ByVal codigo_de_producto As Long, _
                                   ByVal codigo_empresa As Long, _
                                   ByVal codigo_sucursal As Long) As DataTable
        ser.Abrir(sqlc)
        dtPrecio.Rows.Clear()
        sql = ""
        If codigo_sucursal <> 0 Then
            sql = "DECLARE @EMPRE NUMERIC(9), @SUCU NUMERIC(9) SET @EMPRE = " & codigo_empresa & _
                                   " SET @SUCU = " & codigo_sucursal & _
                                   " SELECT PR.CODPRODUCTO, PR.CODTIPOCLIENTE, PR.CODPRIORIDAD, " & _
            "PR.CODMONEDA, ISNULL(ROUND(PR.PRECIOVENTA,0),0) AS PRECIOVENTA FROM PRECIO PR WHERE PR.CODPRODUCTO = " & codigo_de_producto & _
            " AND PR.CODEMPRESA = @EMPRE AND PR.CODSUCURSAL = @SUCU"
        Else
            sql = "SELECT PR.CODPRODUCTO, PR.CODTIPOCLIENTE, PR.CODPRIORIDAD, " & _
            "PR.CODMONEDA, ISNULL(ROUND(PR.PRECIOVENTA,0),0) AS PRECIOVENTA FROM PRECIO PR " & _
            "WHERE PR.CODPRODUCTO = " & codigo_de_producto & _
            " AND PR.CODEMPRESA = " & codigo_empresa & " "
        End If
        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtPrecio)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtPrecio
    End Function

    ''' <summary>
    ''' Loads the containers recorded for a sale with quantity, weight and SUBTOTAL = CANTIDAD ×
    ''' PESO, for example 4 × 2.5 = 10, along with both control flags.
    ''' </summary>
    Public Function DsRecorrerEnvase(ByVal codigo As Long) As DataTable
        ser.Abrir(sqlc)
        dtEnvase.Rows.Clear()
        sql = ""
        sql = " SELECT VE.CODPRODUCTO, VE.LINEANUMERO, " & _
        " E.CODENVASE, RTRIM(E.NUMENVASE) AS NUMENVASE, RTRIM(E.DESENVASE) AS DESENVASE, " & _
        " VE.CANTIDAD, VE.PESO, (VE.CANTIDAD * VE.PESO) AS SUBTOTAL, " & _
        " VE.CONTROLARPESO, VE.CONTROLARSTOCK " & _
        " FROM VENTASENVASE VE INNER JOIN ENVASE E ON E.CODENVASE = VE.CODENVASE " & _
        " WHERE VE.CODVENTA = " & codigo
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtEnvase)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtEnvase

    End Function
    ''' <summary>
    ''' Returns the stock of one product in one sucursal; a missing row or any exception gives 0.
    ''' The Return inside Try reads the value before Finally closes the reader and hands the
    ''' connection to ser.Cerrar.
    ''' </summary>
    Public Function ProductoSucursal(ByVal codigoProducto As Long, _
                                     ByVal codigoSucursal As Long) As Decimal
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT PS.CANTIDAD FROM PRODUCTOSUCURSAL PS WHERE PS.CODPRODUCTO = " & _
              codigoProducto & " AND PS.CODSUCURSAL = " & codigoSucursal & " "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            If dr.HasRows Then
                dr.Read()
                Return dr.Item("CANTIDAD")
            Else
                Return 0
            End If
        Catch
            Return 0
        Finally
            dr.Close()
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Lists the sales that hang from another through CODVENTAPERTENECE. This is the link
    ''' Insertar_Mayorista uses for card sales and the one Eliminar deletes by.
    ''' </summary>
    Public Function DsVentasPertenece(ByVal codventa As Long) As DataTable
        ser.Abrir(sqlc)
        dtVentaTarjeta.Rows.Clear()
        sql = ""
        sql = " SELECT VE.CODVENTA " & _
        " FROM VENTAS VE  " & _
        " WHERE VE.CODVENTAPERTENECE = " & codventa
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtVentaTarjeta)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtVentaTarjeta
    End Function
#End Region

    ''' <summary>
    ''' Returns, as Object, an open reader over the codes and trimmed numbers of a company's ESTADO
    ''' 0 sales, optionally limited to one comprobante. condicion is appended as raw SQL after the
    ''' last WHERE clause, so it must continue that clause. Nothing here passes the connection to
    ''' ser.Cerrar, so the caller must read and close the reader while the connection stays open.
    ''' </summary>
    Public Function ObtenerFacturas(ByVal condicion As String, _
                                    ByVal codEmpresa As String, Optional ByVal CodComprobante As Long = 0)
        ser.Abrir(sqlc)

        sql = ""
        If CodComprobante <> 0 Then
            sql = "SELECT V.CODVENTA, rtrim(V.NUMVENTA) AS NUMVENTA " & _
                "FROM VENTAS V " & _
                "WHERE ESTADO = 0 AND CODCOMPROBANTE = " & CodComprobante & " AND CODEMPRESA = " & codEmpresa & " " & condicion
        Else
            sql = "SELECT V.CODVENTA, rtrim(V.NUMVENTA) AS NUMVENTA " & _
                "FROM VENTAS V " & _
                "WHERE ESTADO = 0 AND CODEMPRESA = " & codEmpresa & " " & condicion
        End If
        Try
            ' The shared cmd is replaced by a fresh command on sqlc, so later methods start with
            ' no parameters and no transaction until they set one.
            cmd = New SqlClient.SqlCommand(sql, sqlc)
            dr = cmd.ExecuteReader

        Finally

        End Try
        Return dr
    End Function

    ''' <summary>
    ''' Changes only CODCLIENTE of the sale identified by codventa; the other arguments feed the
    ''' audit text. Runs in its own named transaction and returns codventa after commit, or 0 after
    ''' showing the error.
    ''' </summary>
    Public Function Modificar(ByVal codMoneda As Long, _
                              ByVal codUsuario As Long, _
                              ByVal codEmpresa As Long, _
                              ByVal codSucursal As Integer, _
                              ByVal numsucursal As String, _
                              ByVal codCliente As Long, _
                              ByVal codComprobante As Integer, _
                              ByVal numVenta As String, _
                              ByVal numVentaTimbrado As String, _
                              ByVal fechaVenta As Date, _
                              ByVal cotizacion1 As String, _
                              ByVal cotizacion2 As String, _
                              ByVal total_exenta As String, _
                              ByVal total_gravada As String, _
                              ByVal total_iva As String, _
                              ByVal total_descuento As String, _
                                      ByVal porcendescuento As String, _
                              ByVal codvendedor As Integer, _
                              ByVal estado As Integer, _
                              ByVal tipoVenta As String, _
                              ByVal detalles As DataTable, _
                              ByVal detcobranza As DataTable, _
                              ByVal modalidad As String, _
                              ByVal DirEnvio As String, _
                              ByVal codigo_ip As String, _
                              ByVal numCaja As Long, _
                              ByVal vuelto As String, _
                              ByRef dtFormaCobro As DataTable, _
                              ByRef dtCheque As DataTable, _
                              ByVal dtTarjeta As DataTable, _
                              ByVal dtNotaCredito As DataTable, _
                              ByVal dtPresupuestoVenta As DataTable, _
                              ByVal codTurno As Long, _
                              ByVal importedescontado As String, _
                              ByVal ClienteFactura As String, ByVal codventa As Long) As Long
        ser.Abrir(sqlc)
        Me.myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "modificarventas")
        cmd.Connection = sqlc
        cmd.Transaction = Me.myTrans

        Dim numVentaReturn As String
        Dim costo As String
        Dim cantidad, porcenIVA, porcenDesc, porcenCom As String
        Dim precioVentaBruto, precioVentaNeto, precioVentaLista As String
        Dim costopromedio As Long
        Dim codAuditoria As Long
        Dim porcen As Decimal = 100
        Dim rowproducto As DataRow
        Dim totalIva As Decimal = 0
        If ClienteFactura = "0" Then
            ClienteFactura = "NULL"
        End If

        Try
            sql = ""
            sql = "UPDATE VENTAS SET CODCLIENTE =" & codCliente & " WHERE CODVENTA = " & codventa & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' The audit description is one string holding code, number, sucursal, comprobante,
            ' currency, dates and the new client's name looked up by codCliente. It is written
            ' through cmd, so it commits or rolls back with the update.
            auditoria.InsertarTabla("Ventas", "CODVENTA :" & codventa & " ,NROVENTA :" & numVenta, _
                                    "SUCURSAL : " & funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSucursal, codEmpresa) & _
                                    " ,COMPROBANTE : " & funcion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codComprobante, codEmpresa) & _
                                    "  ,MONEDA : " & funcion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codMoneda, codEmpresa) & _
                                    "  ,FECHAVENTA : " & fechaVenta & " ,FECHAPROCESO : " & Now.ToShortDateString & _
                                    " ,CLIENTE : " & funcion.Descripcion_Tabla("RTRIM(APELLIDO) + ' ' + RTRIM(NOMBRE)", "CLIENTES", "CODCLIENTE", codCliente, codEmpresa), 0, 1, 0, _
                                    codUsuario, codEmpresa, cmd)

            myTrans.Commit()

        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                myTrans.Rollback("modificarventas")
            Catch ex2 As SqlClient.SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return 0
                End If
            End Try
            Return 0
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return codventa
    End Function

End Class
