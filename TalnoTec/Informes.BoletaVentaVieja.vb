' Builds one sale's receipt from the database and sends it to a named printer as a single
' BarControls.Ticket. It relies on the class members sql, cmd, dr, sqlc and ser. The connection
' opened before the company query stays open through the three DETPC lookups and the sale-line
' query, and the Finally of the second Try closes it. While the sale lines are read, it adds up
' the line amounts, the per-line discounts and the gross taxable amounts for the 5% and 10% rates.
' The VAT shown in the totals is then worked out from those gross amounts.
Imports System.Data.SqlClient

Partial Public Class Informes

    ''' <summary>
    ''' Builds and prints the sale receipt. The order is: the company and branch header, the stamp
    ''' number with its validity, the sale lines, the totals split by VAT rate, the exempt total,
    ''' then the footer. Nothing is printed when the named printer is not found or the sale has
    ''' no lines.
    ''' </summary>
    Public Sub ImprimirBoletaVenta_VIEJO(ByVal NombreImpresora As String, ByVal Codventa As Long, ByVal Codsucursal As Long, _
        ByVal Descobrador As String, ByVal candecimales As Integer, _
         ByVal empCodigo As Long, ByVal cambio As String, ByVal puerto As String, ByVal NroTimbrado As String, ByVal fechavalidez As String, _
         ByVal IpMaquina As String, ByVal CodComprobante As Long, Optional ByVal boleta As String = "")
        ' The ticket collects header, sub-header, item, total and footer lines in separate groups,
        ' so adding the invoice heading after the sale query still places it in the header block,
        ' after the validity lines.
        Dim ticket As New BarControls.Ticket

        ' These TxtMoneda controls are used as formatters: a value is assigned to Text, passed
        ' through TextoSQL, and Text is read back for printing.
        Dim Rtext, RCantidad As New TxtMoneda.TxtMoneda
        Dim Rdescuento As New TxtMoneda.TxtMoneda
        Dim RPrecio As New TxtMoneda.TxtMoneda
        Dim Rvuelto As New TxtMoneda.TxtMoneda
        Dim Rpagado As New TxtMoneda.TxtMoneda
        Dim RDescEspecial As New TxtMoneda.TxtMoneda

        Dim NumVenta, Cliente, Cedula, dircliente, fecha, vendedor, NomEmp, RucEmp, DirSuc, TelEmp, Sucursal, DirSucursal, modpago, telef, CodProducto, NombreProducto As String
        ' gravada and topeiva accumulate the 10% lines; gravada1 and tope1iva accumulate the 5%
        ' lines. The gravada values hold gross amounts that include the tax.
        Dim TotalExenta, id, totaliva, topeiva, gravada, tope1iva, gravada1, iva1, totiva, iva2, iva22 As Decimal
        Dim RucCliente As String
        Dim strImporte, strPrecio As String
        totaliva = 0
        tope1iva = 0
        topeiva = 0
        iva22 = 0
        gravada1 = 0
        gravada = 0
        id = 0
        iva1 = 0
        iva2 = 0

        Rtext.Clear()
        RCantidad.Clear()
        Rdescuento.Clear()
        RPrecio.Clear()
        Rvuelto.Clear()
        Rpagado.Clear()


        ' The decimal count is normalised to either 0 or 2, so an input of 1 or 3 also becomes 2.
        If candecimales <> 0 Then
            candecimales = 2
        End If

        Rtext.TxtMonedaDecimales = CStr(candecimales)
        ' Quantities are always formatted with two decimals, whatever the currency decimals are.
        RCantidad.TxtMonedaDecimales = CStr(2)
        Rdescuento.TxtMonedaDecimales = CStr(candecimales)
        RPrecio.TxtMonedaDecimales = CStr(candecimales)
        Rvuelto.TxtMonedaDecimales = CStr(candecimales)



        sql = ""
        Try
            ' EMPRESA and SUCURSAL are cross-joined and filtered to the given company and branch.
            ' Each row read adds another copy of the six header lines.
            sql = "SELECT RTRIM(E.NOMFANTASIA) AS NOMFANTASIA, " & _
             "ISNULL(RTRIM(E.RUCCONTRIBUYENTE),'') AS RUC, " & _
             "ISNULL(RTRIM(E.NOMREPRESENTANTE),'') AS NOMREPRESENTANTE, " & _
             "ISNULL(RTRIM(S.DIRECCION),'') AS DIRECCION, RTRIM(E.TELEFONO) AS TELEFONO " & _
             "  FROM EMPRESA E, SUCURSAL S" & _
             " WHERE E.CODEMPRESA =  " & empCodigo & " AND S.CODSUCURSAL = " & Codsucursal & " AND S.CODEMPRESA = E.CODEMPRESA "

            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql


            dr = cmd.ExecuteReader
            Do While dr.Read

                NomEmp = RecortaCaracteres(CStr(dr("NOMFANTASIA")), 40)
                RucEmp = RecortaCaracteres(CStr("R.U.C. " + dr("RUC")), 40)
                DirSuc = RecortaCaracteres(CStr(dr("DIRECCION")), 40)
                TelEmp = RecortaCaracteres(CStr("TEL. " & dr("TELEFONO")), 40)

                ticket.AddHeaderLine(RecortaCaracteres("* * * * *", 40))
                ticket.AddHeaderLine("")
                ticket.AddHeaderLine(NomEmp)
                ticket.AddHeaderLine(RucEmp)
                ticket.AddHeaderLine(DirSuc)
                ticket.AddHeaderLine(TelEmp)
            Loop
        Catch ex As Exception
            MsgBox(ex.ToString())
        Finally
            dr.Close()
        End Try
        Dim timbrado, vigdesde, vighasta As String
        ' The same command object is reused. Clearing the parameters leaves only @IpMaquina for
        ' the three scalar lookups, which differ only in the selected column. Style 103 returns
        ' dd/mm/yyyy text.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@IpMaquina", IpMaquina)
        cmd.CommandText = "select isnull((CONVERT(VARCHAR(10),NROTIMBRADO,103)),'') from DETPC WHERE IP = @IpMaquina" & _
                                         " AND CODEMPRESA= " & empCodigo & _
                                         " AND CODSUCURSAL = " & Codsucursal & _
                                         " AND CODCOMPROBANTE = " & CodComprobante & _
                                         ""
        ' If no DETPC row matches, ExecuteScalar returns Nothing, and the header line then shows
        ' only its label.
        timbrado = cmd.ExecuteScalar
        cmd.CommandText = "select isnull((CONVERT(VARCHAR(10),INICIOVALIDEZ,103)),'') from DETPC WHERE IP = @IpMaquina" & _
                                         " AND CODEMPRESA= " & empCodigo & _
                                         " AND CODSUCURSAL = " & Codsucursal & _
                                         " AND CODCOMPROBANTE = " & CodComprobante & _
                                         ""
        vigdesde = cmd.ExecuteScalar
        cmd.CommandText = "select isnull((CONVERT(VARCHAR(10),VALIDEZ,103)),'') from DETPC WHERE IP = @IpMaquina" & _
                                         " AND CODEMPRESA= " & empCodigo & _
                                         " AND CODSUCURSAL = " & Codsucursal & _
                                         " AND CODCOMPROBANTE = " & CodComprobante & _
                                         ""
        vighasta = cmd.ExecuteScalar
        ' The parameters are cleared again so the sale query, which uses none, runs with an empty
        ' collection.
        cmd.Parameters.Clear()

        ticket.AddHeaderLine(RecortaCaracteres("NRO. TIMBRADO " + (timbrado), 40))
        ticket.AddHeaderLine(RecortaCaracteres("VIGENCIA DESDE " + (vigdesde), 40))
        ticket.AddHeaderLine(RecortaCaracteres("VIGENCIA HASTA " + (vighasta), 40))

        ticket.AddHeaderLine("")
        ' numlinea counts the sale lines read, and its value decides whether anything after the
        ' query runs.
        Dim numlinea As Long = 0
        Dim sumaImportes, id1 As Decimal
        sumaImportes = 0
        Cliente = ""
        NombreProducto = ""
        CodProducto = ""
        DirSucursal = ""
        vendedor = ""
        dircliente = ""
        telef = ""
        modpago = ""


        Try

            sql = ""
            ' The inner joins drop any line whose product, client, vendor or branch row is
            ' missing. ORDER BY LINEANUMERO keeps the printed order. Sale-level columns repeat on
            ' every row, so variables such as Cliente, fecha and TotalExenta end with the last
            ' row's values.
            sql = "SELECT V.CODVENTA AS CODVENTA, V.TOTALDESCUENTO AS DESCUENTO, VD.CANTIDADVENTA AS CANTIDAD, " & vbCrLf & _
"RTRIM(P.CODIGOBARRA) AS CODPRODUCTO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION,VD.PRECIOVENTABRUTO AS PRECIO, " & vbCrLf & _
"V.NUMVENTA AS NUMVENTA,V.MODALIDADPAGO, " & vbCrLf & _
"VD.PRECIOVENTABRUTO AS PRECIOVENTA, " & vbCrLf & _
"VD.CANTIDADVENTA * VD.PRECIOVENTABRUTO AS TOTAL, V.TOTALEXENTA, V.TOTALIVA, " & vbCrLf & _
"CONVERT(VARCHAR(10),V.FECHAVENTA,103) AS FECHA, " & vbCrLf & _
"RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, " & vbCrLf & _
"RTRIM(CL.DIRECCION) AS DIRCLIENTE, RTRIM(CL.TELEFONO) AS TELEFONO, " & vbCrLf & _
"RTRIM(CL.APELLIDO)+' '+RTRIM(CL.NOMBRE) AS CLIENTE, " & vbCrLf & _
"RTRIM(CL.NUMCEDULA) AS CEDULA, ISNULL(RTRIM(CL.RUC),'') AS RUC, " & vbCrLf & _
"P.CODPRODUCTO AS CODPRODUCTO,  " & vbCrLf & _
"RTRIM(S.DESSUCURSAL) AS SUCURSAL, " & vbCrLf & _
"RTRIM(S.DIRECCION) AS DIRECCION, VD.IVA, VD.[DESC], " & vbCrLf & _
"RTRIM(VEN.NUMVENDEDOR) AS NUMVENDEDOR, RTRIM(VEN.DESVENDEDOR) AS DESVENDEDOR, " & vbCrLf & _
"ISNULL(IMPORTEDESCUENTO,0) AS IMPORTEDESCUENTO, " & _
"VD.IMPORTELINEA AS IMPORTELINEA " & vbCrLf & _
"FROM VENTAS V INNER JOIN  VENTASDETALLE VD ON V.CODVENTA = VD.CODVENTA " & vbCrLf & _
"INNER JOIN PRODUCTOS P ON VD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
"INNER JOIN CLIENTES CL ON V.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
"INNER JOIN VENDEDOR VEN ON V.CODVENDEDOR = VEN.CODVENDEDOR " & vbCrLf & _
"INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
"WHERE V.CODVENTA = " & Codventa & " ORDER BY LINEANUMERO "


            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            numlinea = 0

            Dim des, desc2 As Decimal
            desc2 = 0
            Do While dr.Read
                numlinea = numlinea + 1
                CodProducto = dr("CODPRODUCTO")
                RPrecio.Text = dr("PRECIOVENTA")
                RPrecio.TextoSQL(RPrecio.Text)

                Rtext.Text = dr("IMPORTELINEA")
                Rtext.TextoSQL(Rtext.Text)

                ' The line amount is summed after formatting, so CDbl parses the formatted text.
                sumaImportes += CDbl(Rtext.Text)
                ' DESCUENTO is the sale's TOTALDESCUENTO. It is overwritten on each row rather
                ' than summed, so it is subtracted only once at the end.
                Rdescuento.Text = dr("DESCUENTO")


                NumVenta = dr("NUMVENTA")
                Cliente = dr("CLIENTE")
                RucCliente = dr("RUC")

                Cedula = dr("CEDULA")
                Sucursal = dr("SUCURSAL")
                DirSucursal = dr("DIRECCION")

                NombreProducto = dr("DESCRIPCION")
                fecha = dr("FECHA")

                RCantidad.Text = dr("CANTIDAD")
                RCantidad.TextoSQL(RCantidad.Text)
                vendedor = dr("DESVENDEDOR")
                TotalExenta = dr("totalexenta")
                dircliente = dr("DIRCLIENTE")
                telef = dr("TELEFONO")
                modpago = dr("MODALIDADPAGO")

                ' Each sale line prints two item rows: the product name, then quantity padded to
                ' 13, price to 9 and amount to 10, with thousands commas removed.
                ticket.AddItem(NombreProducto, "", "")
                strPrecio = RPrecio.Text
                strImporte = Rtext.Text
                strPrecio = strPrecio.Replace(",", "")
                strImporte = strImporte.Replace(",", "")
                ' IMPORTEDESCUENTO (0 when null) is accumulated across lines, and RDescEspecial
                ' holds the running total, ending as the sale's special discount.
                desc2 = desc2 + dr("IMPORTEDESCUENTO")
                RDescEspecial.Text = CStr(desc2)
                ticket.AddItem(CStr(Math.Round(dr("CANTIDAD"), 2)).PadLeft(13), "", strPrecio.PadLeft(9) & strImporte.PadLeft(10))

                ' Only rates 5 and 10 feed the taxable bases. Any other positive rate is left out
                ' of both, and the exempt amount comes from TOTALEXENTA instead.
                If (dr("IVA") > 0) Then
                    Select Case dr("IVA")
                        Case 5
                            If (dr("DESC") <> 0) Then
                                ' The line's percentage discount is taken off before it is added.
                                ' For example, price 1000, quantity 3 and DESC 10 add 3000 − 300 =
                                ' 2700 to gravada1 and 300 to tope1iva. Rounding to whole units
                                ' happens after every addition.
                                gravada1 = CDec(Math.Round(gravada1 + ((dr("PRECIOVENTA") * dr("CANTIDAD")) - (((dr("PRECIOVENTA") * dr("DESC") / 100) * dr("CANTIDAD")))), 0))
                                tope1iva = CDec(Math.Round(tope1iva + ((dr("PRECIOVENTA") * dr("DESC") / 100) * dr("CANTIDAD")), 0))
                            Else
                                gravada1 = CDec(Math.Round(gravada1 + (dr("PRECIOVENTA") * dr("CANTIDAD")), 0))
                                ' With DESC equal to 0, this adds zero to tope1iva.
                                tope1iva = CDec(Math.Round(tope1iva + ((dr("PRECIOVENTA") * dr("DESC") / 100) * dr("CANTIDAD")), 0))
                            End If
                        Case 10
                            If (dr("DESC") <> 0) Then
                                gravada = CDec(Math.Round(gravada + ((dr("PRECIOVENTA") * dr("CANTIDAD")) - (((dr("PRECIOVENTA") * dr("DESC") / 100) * dr("CANTIDAD")))), 0))
                                topeiva = CDec(Math.Round(topeiva + ((dr("PRECIOVENTA") * dr("DESC") / 100) * dr("CANTIDAD")), 0))
                            Else
                                gravada = CDec(Math.Round(gravada + (dr("PRECIOVENTA") * dr("CANTIDAD")), 0))
                                topeiva = CDec(Math.Round(topeiva + ((dr("PRECIOVENTA") * dr("DESC") / 100) * dr("CANTIDAD")), 0))
                            End If

                    End Select
                End If
            Loop
        Catch ex As Exception
            MsgBox(ex.ToString())
        Finally
            ' Errors in either query are only shown in a message box. The reader and connection
            ' are closed either way, and the method continues with whatever values were read.
            dr.Close()
            ser.Cerrar(sqlc)
        End Try

        ' No receipt for a sale without lines, or whose lines could not be read.
        If numlinea = 0 Then Exit Sub

        Rvuelto.Text = cambio

        ' MODALIDADPAGO "0" prints the cash heading and any other value prints the credit heading.
        If modpago = "0" Then
            ticket.AddHeaderLine(RecortaCaracteres("F A C T U R A  C O N T A D O", 40))
        Else
            ticket.AddHeaderLine(RecortaCaracteres("F A C T U R A  C R E D I T O", 40))
        End If

        ' The optional boleta text is appended to the date line and defaults to an empty string.
        ticket.AddSubHeaderLine(RecortaCaracteres("FECHA   : " + fecha.Trim + " " + boleta, 40))
        ticket.AddSubHeaderLine(RecortaCaracteres("NUMERO  : " + NumVenta.Trim, 40))
        ticket.AddSubHeaderLine(RecortaCaracteres("CLIENTE : " + Cliente.Trim, 40))

        ' The client's RUC is preferred. Without one, the ID number is used, and if that is empty
        ' a fixed placeholder is printed.
        If RucCliente.Trim <> "" Then
            ticket.AddSubHeaderLine("RUC/CI  : " & RucCliente)
        Else
            If Cedula = "" Then
                ticket.AddSubHeaderLine("RUC/CI  : " & "XXXXX")
            Else
                ticket.AddSubHeaderLine("RUC/CI  : " & Cedula)
            End If
        End If

        Dim total1 As Decimal = 0
        ' The total to pay is the sum of line amounts minus the sale discount rounded to the
        ' currency decimals. For example, lines of 15000 and 5000 with a discount of 1000 give
        ' 19000.
        total1 = sumaImportes - Math.Round(CDec(Rdescuento.Text), candecimales)

        Dim Rtext1 As New TxtMoneda.TxtMoneda
        Rtext1.TxtMonedaDecimales = candecimales
        Rtext1.Text = CStr(total1)
        Rtext1.TextoSQL(Rtext1.Text)

        Rdescuento.Text = Math.Round(CDec(Rdescuento.Text), candecimales)
        Rdescuento.TextoSQL(Rdescuento.Text)
        ticket.AddTotal("DESCUENTO", Rdescuento.Text)

        ' Commas are stripped so the CDbl check on the special discount in the signature condition
        ' can parse the text.
        RDescEspecial.TextoSQL(RDescEspecial.Text)
        RDescEspecial.Text = RDescEspecial.Text.Replace(",", "")
        ticket.AddTotal("DESCUENTO ESPECIAL", RDescEspecial.Text)


        ticket.AddTotal("TOTAL A PAGAR", Rtext1.Text)
        ticket.AddFooterLine("")




        ticket.AddTotal(RecortaCaracteres("---------------------------------------", 40), "")


        ' TOTAL GRAVADA prints the gross amount including tax.
        Rtext1.Text = Math.Round(gravada - iva2, 0)
        Rtext1.TextoSQL(Rtext1.Text)

        ticket.AddTotal("TOTAL GRAVADA 10%", Rtext1.Text)

        ' The 10% tax contained in a gross amount is gross / 1.1 × 0.10, which is gross / 11, so
        ' 11000 gives 1000.
        Rtext1.Text = Math.Round((CDbl(gravada - iva2) / 1.1 * 10 / 100), 0)
        Rtext1.TextoSQL(Rtext1.Text)

        ticket.AddTotal("TOTAL I.V.A. 10%", Rtext1.Text)



        Rtext1.Text = Math.Round(gravada1 - iva1, 0)

        Rtext1.TextoSQL(Rtext1.Text)

        ticket.AddTotal("TOTAL GRAVADA 5%", Rtext1.Text)

        ' The 5% tax contained in a gross amount is gross / 1.05 × 0.05, which is gross / 21, so
        ' 21000 gives 1000.
        Rtext1.Text = Math.Round((CDbl(gravada1 - iva1) / 1.05 * 5 / 100), 0)
        Rtext1.TextoSQL(Rtext1.Text)

        ticket.AddTotal("TOTAL I.V.A. 5%", Rtext1.Text)

        ' The total VAT adds the two already-rounded parts, so it equals the sum of the two
        ' printed VAT lines.
        totiva = Math.Round((CDbl(gravada - iva2) / 1.1 * 10 / 100), 0) + Math.Round((CDbl(gravada1 - iva1) / 1.05 * 5 / 100), 0)


        Rtext1.Text = totiva
        Rtext1.TextoSQL(Rtext1.Text)

        ticket.AddTotal("TOTAL I.V.A.", Rtext1.Text)

        ' Math.Round on a Decimal rounds to a whole number, sending midpoints to the even
        ' neighbour.
        Rtext1.Text = CStr(Math.Round(TotalExenta))
        Rtext1.TextoSQL(Rtext1.Text)

        ticket.AddTotal("TOTAL EXENTA", Rtext1.Text)

        ticket.AddFooterLine("VENDEDOR : " + vendedor)
        ticket.AddFooterLine("CAJERO   : " + Descobrador)

        ' A signature block is added when there is a special discount or the payment mode is 1. Or
        ' evaluates both sides, so modpago is always converted with CDbl.
        If (CDbl(RDescEspecial.Text) > 0 Or CDbl(modpago) = 1) Then
            ticket.AddFooterLine("")
            ticket.AddFooterLine("FIRMA:_________________________________")
            ticket.AddFooterLine("")
            ticket.AddFooterLine("ACLARACION:____________________________")
            ticket.AddFooterLine("")
            ticket.AddFooterLine("C.I. Nro:______________________________")
            ticket.AddFooterLine("")
            ticket.AddFooterLine("CHAPA Nro:_____________________________")
        End If

        ticket.AddFooterLine("")

        ticket.AddFooterLine(RecortaCaracteres("*MUCHAS GRACIAS POR SU COMPRA*", 40))
        ticket.AddFooterLine("")
        ticket.AddFooterLine(RecortaCaracteres("* * * * *", 40))
        ticket.AddFooterLine("")

        ' Nothing is sent to the printer before this point, so all the lines added above reach it
        ' together.
        If ticket.PrinterExists(NombreImpresora) Then
            ticket.PrintTicket(NombreImpresora)
        End If

    End Sub

End Class
