' The printed sale ticket (TalnoTec.Informes.ImprimirBoletaVenta and its old version): the sale is
' printed on the CUPS queue PDF (stubs/printer/setup.sh), whose cups-pdf output is read back as text.
Public Class InformesTicketTests
    ''' <summary>
    ''' A fresh company per test; its code also makes the cashier text that tells this test's ticket
    ''' apart from other tickets.
    ''' </summary>
    Private ReadOnly emp As New Empresa
    Private ReadOnly cliente, comprobante, vendedor, gravado, exento As Long
    ''' <summary>
    ''' Terminal key of the stamp row inserted below; sales and prints pass the same value so the
    ''' stamp and its number sequence are found.
    ''' </summary>
    Private Const Ip As String = "192.168.0.10"
    Private Const Impresora As String = "PDF"
    ''' <summary>
    ''' The folder under the user's profile where the ticket PDFs are searched for.
    ''' </summary>
    Private Shared ReadOnly Salida As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")

    ' A service station with its branch address split by '-' and its minimarket, a stamp valid for
    ' 2026 at terminal 192.168.0.10, and two products: one taxed at 10%, one exempt.
    Sub New()
        Ejecutar("UPDATE EMPRESA SET NOMFANTASIA = 'ESTACION SAN JOSE', RUCCONTRIBUYENTE = '80012345-6', TELEFONO = '021 555 000' WHERE CODEMPRESA = @p0", emp.Codigo)
        ' The '-' in the address is where the new ticket breaks it into two lines; MINIMARKET = 1
        ' adds that heading, and the empty branch phone leaves the TEL. line to the company's.
        Ejecutar("UPDATE SUCURSAL SET DIRECCION = 'RUTA 2 KM 20 - CAPIATA', TELEFONO = '', MINIMARKET = 1 WHERE CODSUCURSAL = @p0", emp.Sucursal)
        cliente = Nuevo("CLIENTES", "CODCLIENTE")
        Ejecutar("INSERT INTO CLIENTES (CODCLIENTE, CODEMPRESA, NUMCLIENTE, APELLIDO, NOMBRE, RUC, NUMCEDULA, DIRECCION, TELEFONO, CLIENTEEXENTO) VALUES (@p0, @p1, 'C1', 'BENITEZ', 'ANA', '4455667-1', '4455667', 'MCAL. LOPEZ 100', '0981 111 222', 0)", cliente, emp.Codigo)
        comprobante = Nuevo("TIPOCOMPROBANTE", "CODCOMPROBANTE")
        Ejecutar("INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, CODEMPRESA, NUMTIPOCOMPRO, DESCOMPROBANTE, NCREDITO) VALUES (@p0, @p1, 'FAC', 'FACTURA', 0)", comprobante, emp.Codigo)
        ' ULTIMO 41 makes the sale number 42, which with the "001" and "002" passed to the sale
        ' prints as 0010020000042; the validity dates are stored unpadded and printed as
        ' dd/MM/yyyy.
        Ejecutar("INSERT INTO DETPC (CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, IP, NROTIMBRADO, INICIOVALIDEZ, VALIDEZ, ULTIMO) " & _
            "VALUES (@p0, @p1, @p2, @p3, '12345678', '1/1/2026', '31/12/2026', 41)", emp.Codigo, emp.Sucursal, comprobante, Ip)
        vendedor = Nuevo("VENDEDOR", "CODVENDEDOR")
        Ejecutar("INSERT INTO VENDEDOR (CODVENDEDOR, NUMVENDEDOR, DESVENDEDOR) VALUES (@p0, 'V1', 'GOMEZ')", vendedor)
        gravado = Nuevo("PRODUCTOS", "CODPRODUCTO")
        ' Takes the key after gravado for the second product, so that key must still be free.
        exento = gravado + 1
        For Each p As Object() In {New Object() {gravado, "NAFTA 95"}, New Object() {exento, "AGUA 2L"}}
            ' Barcodes "770" plus the key differ per product.
            Ejecutar("INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODIGOBARRA, DESPRODUCTO, CODMONEDA, COSTOPP, ULTIMOCOSTO) VALUES (@p0, @p1, @p2, @p3, @p4, 1000, 1000)", _
                p(0), emp.Codigo, "770" & CStr(p(0)), p(1), emp.Moneda)
        Next
    End Sub

    ' A sale as the sales screen saves it: 3 x NAFTA 95 at 12.500 (10% VAT) and 2 x AGUA 2L at 4.000
    ' (exempt), 45.500 in all, cash ("0") or credit ("1").
    Private Function Venta(ByVal modalidad As String) As Long
        ' Every value goes in as text in the screen's format, with '.' as thousands separator.
        Dim lineas As DataTable = Tabla("Cantidad,PrecioVentaBruto,PrecioVentaNeto,PrecioVentaLista,CostoPromedio,UltimoCosto,PorIva,PorDesc,PorcenComi,Exenta,Gravada,CodProducto,CodMonedaProducto")
        ' 3 x 12.500 = 37.500, all taxed at 10%.
        lineas.Rows.Add("3", "12.500", "12.500", "12.500", "1.000", "1.000", "10", "0", "0", "0", "37.500", gravado, emp.Moneda)
        ' 2 x 4.000 = 8.000, all exempt.
        lineas.Rows.Add("2", "4.000", "4.000", "4.000", "1.000", "1.000", "0", "0", "0", "8.000", "0", exento, emp.Moneda)
        Dim formas As DataTable = Tabla("LINEA,CODFORCOBRO,CODMONEDA,cotizacion1,cotizacion2,importeformacobro")
        Dim cuotas As DataTable = Tabla("CUOTA,Importe,VENCIMIENTO")
        ' Credit: a single instalment of the whole 45.500.
        If modalidad = "1" Then cuotas.Rows.Add("1", "45.500", "10/12/2026")
        ' "8000", "37500" and "3409" are the exempt, taxed and VAT totals the ticket prints;
        ' 37.500 / 11 = 3.409,09 is the VAT included in a 10% price, rounded down.
        Dim cod As Long = New SentVentas.Ventas().Insertar_Mayorista(emp.Moneda, emp.Usuario, emp.Codigo, CInt(emp.Sucursal), "001", cliente, CInt(comprobante), "", "", _
            New Date(2026, 11, 10), "1", "1", "8000", "37500", "3409", "0", "0", CInt(vendedor), 0, "1", lineas, cuotas, modalidad, "", Ip, 1, "0", _
            formas, Tabla("linea"), Tabla("linea"), Tabla("linea"), New DataTable, 1, "0", "0", 0, "001", "002", "", 0, 0, 0, "0")
        ' Zero means the sale was not saved.
        Assert.NotEqual(0L, cod)
        Return cod
    End Function

    ' Runs imprimir, then waits up to segundos for the PDF that cups-pdf writes with marca in it and
    ' gives its lines, spacing collapsed; none when no such ticket comes out.
    Private Shared Function Impreso(ByVal marca As String, ByVal segundos As Integer, ByVal imprimir As Action) As String()
        ' One second back, so a file stamped within the same second as the print still passes the
        ' LastWriteTime test.
        Dim antes As Date = Date.Now.AddSeconds(-1)
        imprimir()
        ' One look per second, so segundos is also the number of tries.
        For intento As Integer = 1 To segundos
            Threading.Thread.Sleep(1000)
            ' Files still at length zero are skipped and looked at again on a later try.
            For Each pdf As IO.FileInfo In New IO.DirectoryInfo(Salida).GetFiles("*.pdf").Where(Function(f) f.LastWriteTime >= antes AndAlso f.Length > 0)
                Dim p As New Process()
                ' -layout keeps each printed line on one text line; "-" sends the text to standard
                ' output.
                p.StartInfo = New ProcessStartInfo("pdftotext", "-layout """ & pdf.FullName & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True}
                p.Start()
                ' Reading all output before WaitForExit keeps a full pipe from blocking the child
                ' process.
                Dim texto As String = p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                ' PDFs from other tests may sit in the folder; only the one holding marca counts.
                If texto.Contains(marca) Then
                    ' Splits on LF, CR and form feed, trims, collapses runs of blanks to one space
                    ' and drops empty lines, so "3,00    12.500   37.500" compares as "3,00 12.500
                    ' 37.500".
                    Return texto.Split({vbLf, vbCr, vbFormFeed}, StringSplitOptions.RemoveEmptyEntries) _
                        .Select(Function(l) Text.RegularExpressions.Regex.Replace(l.Trim(), "\s+", " ")).Where(Function(l) l <> "").ToArray()
                End If
            Next
        Next
        ' Nothing matched within the time given.
        Return New String() {}
    End Function

    <Fact>
    Public Sub ImprimirBoletaVenta_ImprimeLaFacturaContadoConSusLineasYTotales()
        Dim cod As Long = Venta("0")
        Dim cajero As String = "CAJERO " & emp.Codigo
        Dim l As String() = Impreso(cajero, 60, Sub() Call New TalnoTec.Informes().ImprimirBoletaVenta(Impresora, cod, emp.Sucursal, cajero, 0, emp.Codigo, "0", "", "", "", Ip, comprobante))
        ' The title letters come spaced out; 45.500 = 37.500 + 8.000, and the VAT total equals the
        ' 10% VAT as there are no 5% lines.
        For Each linea As String In {"* * * * *", "ESTACION SAN JOSE", "ESTACIONES DE SERVICIO", "MINIMARKET", "R.U.C. 80012345-6", "RUTA 2 KM 20", "CAPIATA", _
                "TEL. 021 555 000", "NRO. TIMBRADO 12345678", "VIGENCIA DESDE 01/01/2026", "VIGENCIA HASTA 31/12/2026", "F A C T U R A C O N T A D O", _
                "FECHA : 10/11/2026", "NUMERO : 0010020000042", "CLIENTE : BENITEZ ANA", "RUC/CI : 4455667-1", _
                "NAFTA 95", "3,00 12.500 37.500", "AGUA 2L", "2,00 4.000 8.000", "DESCUENTO 0", "TOTAL A PAGAR 45.500", _
                "TOTAL GRAVADA 10% 37.500", "TOTAL I.V.A. 10% 3.409", "TOTAL GRAVADA 5% 0", "TOTAL I.V.A. 3.409", "TOTAL EXENTA 8.000", _
                "VENDEDOR : GOMEZ", "CAJERO : " & cajero, "ORIGINAL : CLIENTE", "DUPLICADO: ARCHIVO TRIBUTARIO", "*MUCHAS GRACIAS POR SU COMPRA*"}
            Assert.Contains(linea, l)
        Next
        ' Products print in the order of the sale lines.
        Assert.True(Array.IndexOf(l, "NAFTA 95") < Array.IndexOf(l, "AGUA 2L"))
        ' A cash sale carries no signature line.
        Assert.DoesNotContain("FIRMA:_________________________________", l)
    End Sub

    ' The old ticket: the branch address on one line, no station heading; a credit sale adds the
    ' signature block.
    <Fact>
    Public Sub ImprimirBoletaVentaViejo_ImprimeLaFacturaCreditoConLaFirma()
        Dim cod As Long = Venta("1")
        Dim cajero As String = "CAJERO " & emp.Codigo
        Dim l As String() = Impreso(cajero, 60, Sub() Call New TalnoTec.Informes().ImprimirBoletaVenta_VIEJO(Impresora, cod, emp.Sucursal, cajero, 0, emp.Codigo, "0", "", "", "", Ip, comprobante))
        ' The address stays whole and the title reads CREDITO for modalidad "1".
        For Each linea As String In {"ESTACION SAN JOSE", "R.U.C. 80012345-6", "RUTA 2 KM 20 - CAPIATA", "TEL. 021 555 000", "NRO. TIMBRADO 12345678", _
                "F A C T U R A C R E D I T O", "NUMERO : 0010020000042", "3,00 12.500 37.500", "2,00 4.000 8.000", "TOTAL A PAGAR 45.500", _
                "TOTAL I.V.A. 10% 3.409", "TOTAL EXENTA 8.000", "CAJERO : " & cajero, "FIRMA:_________________________________", "CHAPA Nro:_____________________________"}
            Assert.Contains(linea, l)
        Next
        Assert.DoesNotContain("ESTACIONES DE SERVICIO", l)
    End Sub

    <Fact>
    Public Sub ImprimirBoletaVenta_EnUnaImpresoraQueNoExisteNoImprimeNada()
        Dim cod As Long = Venta("0")
        Dim cajero As String = "CAJERO " & emp.Codigo
        ' Mensajes is read before the print; an equal count afterwards shows the missing printer
        ' added nothing to it.
        Dim antes As Integer = Mensajes
        ' Only 5 seconds, since no file should come.
        Dim l As String() = Impreso(cajero, 5, Sub() Call New TalnoTec.Informes().ImprimirBoletaVenta("NO EXISTE", cod, emp.Sucursal, cajero, 0, emp.Codigo, "0", "", "", "", Ip, comprobante))
        Assert.Empty(l)
        Assert.Equal(antes, Mensajes)
    End Sub

    ' A sale code with no lines: no ticket, and no error.
    <Fact>
    Public Sub ImprimirBoletaVenta_SinLineasNoImprimeNada()
        Dim cajero As String = "CAJERO " & emp.Codigo
        ' A sale key that was never inserted, so it has no lines.
        Dim cod As Long = Nuevo("VENTAS", "CODVENTA")
        Assert.Empty(Impreso(cajero, 3, Sub() Call New TalnoTec.Informes().ImprimirBoletaVenta(Impresora, cod, emp.Sucursal, cajero, 0, emp.Codigo, "0", "", "", "", Ip, comprobante)))
        Assert.Empty(Impreso(cajero, 3, Sub() Call New TalnoTec.Informes().ImprimirBoletaVenta_VIEJO(Impresora, cod, emp.Sucursal, cajero, 0, emp.Codigo, "0", "", "", "", Ip, comprobante)))
    End Sub

    <Fact>
    Public Sub ImprimirBoletaVenta_CierraSuConexion()
        Dim cod As Long = Venta("0")
        ' A nonexistent printer keeps the check to the database work; the count ConexionesDejadas
        ' gives must be 0 to 2.
        Assert.InRange(ConexionesDejadas(Sub() Call New TalnoTec.Informes().ImprimirBoletaVenta("NO EXISTE", cod, emp.Sucursal, "", 0, emp.Codigo, "0", "", "", "", Ip, comprobante)), 0, 2)
        Assert.InRange(ConexionesDejadas(Sub() Call New TalnoTec.Informes().ImprimirBoletaVenta_VIEJO("NO EXISTE", cod, emp.Sucursal, "", 0, emp.Codigo, "0", "", "", "", Ip, comprobante)), 0, 2)
    End Sub
End Class
