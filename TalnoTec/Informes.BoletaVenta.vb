Imports System.Data.SqlClient
Imports Funcion.Funcion

Partial Public Class Informes

    ''' <summary>
    ''' Builds a receipt ticket for one sale and sends it to the named printer. The header comes
    ''' from the company and branch row, then the stamp lines from DETPC, then one item pair per
    ''' sale line while the VAT totals accumulate. After that come the cash or credit heading, the
    ''' client lines, the totals and the footer. It depends on the class-level sql, cmd, dr, ser and
    ''' sqlc, so the reader must be closed before the next command runs on the same connection.
    ''' </summary>
    Sub ImprimirBoletaVenta(ByVal NombreImpresora As String, ByVal Codventa As Int64, ByVal Codsucursal As Int64, ByVal Descobrador As String, ByVal candecimales As Integer, ByVal empCodigo As Int64, ByVal cambio As String, ByVal puerto As String, ByVal NroTimbrado As String, ByVal fechavalidez As String, ByVal IpMaquina As String, ByVal CodComprobante As Int64, Optional ByVal boleta As String = "")
        'Creamos el objeto Ticket
        Dim ticket1 As New BarControls.Ticket
        Dim txttotal As New TxtMoneda.TxtMoneda
        Dim txtcantidad As New TxtMoneda.TxtMoneda
        Dim txtdescuentomodal As New TxtMoneda.TxtMoneda
        Dim txtprecio As New TxtMoneda.TxtMoneda
        Dim total2 As Decimal
        Dim iniciovalidez As String
        Dim validez As String
        Dim timbradonumero As String
        Dim nrofactura As String
        Dim vendedor As String 'PARA IMPRIMIR VENDEDOR
        ''' VARIABLES PARA IPRIMIR TICKET
        Dim secuenciaTicket As Int64 'PARA IMPRIMIR SECUENCIA
        Dim codProducto As String 'PARA IMPRIMIR CODIGO
        Dim descripcion As String 'PARA IMPRIMIR DESCRIPCION
        Dim nombreCliente As String
        Dim idcliente As String
        Dim Dircliente As String
        Dim Telcliente As String
        Dim ruccliente As String
        Dim sucursal As String
        Dim dirsucursal As String
        Dim fechaVenta As String
        Dim modalidadpago As String
        Dim txtcambio As New TxtMoneda.TxtMoneda
        Dim txtivamodal As New TxtMoneda.TxtMoneda
        Dim txtdescuentoespecial As New TxtMoneda.TxtMoneda

        Dim totalventagravadadiez As Decimal = 0
        Dim totalventagravadacinco As Decimal = 0
        Dim condiva As Decimal = 0
        Dim importetotaldiez As Decimal = 0
        Dim ivadiez As Decimal = 0
        Dim importetotalcinco As Decimal = 0
        Dim ivacinco As Decimal = 0

        Dim descuentoespecial As Decimal = 0
        Dim descuentotalespecial As Decimal = 0
        Dim DecRedondeo As Decimal
        Dim DecDesgLinea As Decimal
        Dim TotalDescLinea As Decimal
        Dim totalexenta As Decimal

        txttotal.Clear()
        txtcantidad.Clear()
        txtdescuentomodal.Clear()
        txtprecio.Clear()
        txtcambio.Clear()
        txtivamodal.Clear()

        ' Any nonzero decimal count is forced to 2, so money amounts print with either 0 or 2
        ' decimals.
        If candecimales <> 0 Then
            candecimales = 2
        End If

        txttotal.TxtMonedaDecimales = candecimales
        ' Quantities keep two decimals whatever the money setting.
        txtcantidad.TxtMonedaDecimales = 2
        txtdescuentomodal.TxtMonedaDecimales = candecimales
        txtprecio.TxtMonedaDecimales = candecimales
        txtcambio.TxtMonedaDecimales = candecimales

        ''''''AGREGAR CABECERA DE LAS BOLETAS
        sql = ""
        Dim detallecabecera3 As String
        Dim detallecabecera4 As String
        Dim detallecabecera5 As String
        Dim detallecabecera6 As String
        Dim partirdir As Int32
        Dim detallecabecera7 As String
        Dim detallecabecera8 As String

        Dim detallecabecera As String
        Dim minimarket As Int32

        Try
            ' The branch address is split at its first hyphen. CHARINDEX gives the hyphen's
            ' 1-based position p, and SUBSTRING from 0 with length p returns only the p-1
            ' characters before it, so "Av. Central 123-Luque" gives "Av. Central 123" and
            ' "Luque". PARTIRDIR is 0 when there is no hyphen, and then both parts hold the whole
            ' address. The branch phone falls back to the company phone when it is blank.
            sql = "SELECT RTRIM(E.NOMFANTASIA) AS NOMFANTASIA, " & vbCrLf &
                   "ISNULL(RTRIM(E.RUCCONTRIBUYENTE),'') AS RUC, " & vbCrLf &
                    " CHARINDEX('-',ISNULL(RTRIM(S.DIRECCION),'')) PARTIRDIR," & vbCrLf &
                    " CASE WHEN CHARINDEX('-',ISNULL(RTRIM(S.DIRECCION),''))>0 " & vbCrLf &
                    "THEN " & vbCrLf &
                    "SUBSTRING(ISNULL(RTRIM(S.DIRECCION),''),0,CHARINDEX('-',ISNULL(RTRIM(S.DIRECCION),''))) " & vbCrLf &
                    "ELSE " & vbCrLf &
                    " ISNULL(RTRIM(S.DIRECCION),'') END AS DIRECCION1,  " & vbCrLf &
                    " CASE WHEN CHARINDEX('-',ISNULL(RTRIM(S.DIRECCION),''))>0 " & vbCrLf &
                    "THEN " & vbCrLf &
                    "SUBSTRING(ISNULL(RTRIM(S.DIRECCION),''),CHARINDEX('-',ISNULL(RTRIM(S.DIRECCION),''))+1,LEN(ISNULL(RTRIM(S.DIRECCION),''))) " & vbCrLf &
                    " ELSE " & vbCrLf &
                    "ISNULL(RTRIM(S.DIRECCION),'') END AS DIRECCION2, " & vbCrLf &
                    "ISNULL(RTRIM(E.NOMREPRESENTANTE),'') AS NOMREPRESENTANTE, " & vbCrLf &
                    "ISNULL(RTRIM(S.DIRECCION),'') AS DIRECCION, " & vbCrLf &
                    "IIF(RTRIM(ISNULL(S.TELEFONO,''))= '', RTRIM(E.TELEFONO),RTRIM(S.TELEFONO)) AS TELEFONO, ISNULL(MINIMARKET,0)  AS MINIMARKET " & vbCrLf &
                    "FROM EMPRESA E, SUCURSAL S " & vbCrLf &
                    "WHERE E.CODEMPRESA =  " & empCodigo & " AND S.CODSUCURSAL = " & Codsucursal & " AND S.CODEMPRESA = E.CODEMPRESA "
            ' The connection opened here stays open through the stamp queries and the sale-lines
            ' query, and is closed only in the Finally block after the lines are read.
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader

            ' A set of header lines is added for each returned row, so a company and branch pair
            ' that matches no row leaves the ticket without company lines.
            Do While dr.Read
                detallecabecera = RecortaCaracteres(dr("NOMFANTASIA"), 40)
                detallecabecera3 = RecortaCaracteres("R.U.C. " + dr("RUC"), 40)
                detallecabecera4 = RecortaCaracteres(dr("DIRECCION1"), 40)

                detallecabecera5 = RecortaCaracteres(dr("DIRECCION2"), 40)
                detallecabecera7 = RecortaCaracteres("TEL. " & dr("TELEFONO"), 40)

                detallecabecera6 = RecortaCaracteres("ESTACIONES DE SERVICIO", 40)

                detallecabecera8 = RecortaCaracteres("MINIMARKET", 40)
                minimarket = CInt(dr("MINIMARKET"))
                partirdir = CInt(dr("PARTIRDIR"))
                ticket1.AddHeaderLine(RecortaCaracteres("* * * * *", 40))
                ticket1.AddHeaderLine("")
                ticket1.AddHeaderLine(detallecabecera)

                ' MINIMARKET 1 adds a second activity line under the service-station line.
                If minimarket = 1 Then
                    ticket1.AddHeaderLine(detallecabecera6)
                    ticket1.AddHeaderLine(detallecabecera8)
                Else
                    ticket1.AddHeaderLine(detallecabecera6)
                End If

                ticket1.AddHeaderLine(detallecabecera3)
                ' The address takes two lines only when a hyphen was found; otherwise DIRECCION1
                ' already holds the full address.
                If partirdir > 0 Then
                    ticket1.AddHeaderLine(detallecabecera4)
                    ticket1.AddHeaderLine(detallecabecera5)
                Else
                    ticket1.AddHeaderLine(detallecabecera4)
                End If
                ticket1.AddHeaderLine(detallecabecera7)
            Loop
        Catch ex As Exception
            ' The error is only shown, and execution goes on to the stamp queries on the same
            ' command.
            MsgBox(ex.ToString)
        Finally
            ' The reader must be closed here, because SqlClient refuses to run another command on
            ' a connection that still has an open reader.
            dr.Close()
        End Try
        ''''AGREGAR TIMBRADO
        cmd.Parameters.Clear()
        ' Only the IP is passed as a parameter, and the other filters are concatenated into the
        ' text. All three queries target the same DETPC row. Style 103 gives dd/mm/yyyy text, and
        ' ISNULL turns a null column into an empty string. If no row matches, ExecuteScalar
        ' returns Nothing, which the & concatenation below prints as empty.
        cmd.Parameters.AddWithValue("@IpMaquina", IpMaquina)
        cmd.CommandText = "select isnull((CONVERT(VARCHAR(10),NROTIMBRADO,103)),'') from DETPC WHERE IP = @IpMaquina AND CODEMPRESA= " & empCodigo & " AND CODSUCURSAL = " & Codsucursal & " AND CODCOMPROBANTE = " & CodComprobante & ""
        timbradonumero = cmd.ExecuteScalar
        cmd.CommandText = "select isnull((CONVERT(VARCHAR(10),INICIOVALIDEZ,103)),'') from DETPC WHERE IP = @IpMaquina AND CODEMPRESA= " & empCodigo & " AND CODSUCURSAL = " & Codsucursal & " AND CODCOMPROBANTE = " & CodComprobante & ""
        iniciovalidez = cmd.ExecuteScalar
        cmd.CommandText = "select isnull((CONVERT(VARCHAR(10),VALIDEZ,103)),'') from DETPC WHERE IP = @IpMaquina AND CODEMPRESA= " & empCodigo & " AND CODSUCURSAL = " & Codsucursal & " AND CODCOMPROBANTE = " & CodComprobante & ""
        validez = cmd.ExecuteScalar
        ' Clearing the parameters leaves the command clean for the sale-lines query, which uses
        ' none.
        cmd.Parameters.Clear()

        ''Cabecera de boleta de venta con numero de timbrado
        ticket1.AddHeaderLine(RecortaCaracteres("NRO. TIMBRADO " & timbradonumero, 40))
        ticket1.AddHeaderLine(RecortaCaracteres("VIGENCIA DESDE " & iniciovalidez, 40))
        ticket1.AddHeaderLine(RecortaCaracteres("VIGENCIA HASTA " & validez, 40))
        ticket1.AddHeaderLine("")

        ' These are reset so that a sale whose query fails or returns no rows leaves known values,
        ' and the early exit below relies on secuenciaTicket staying 0.
        secuenciaTicket = 0
        total2 = 0
        nombreCliente = ""
        descripcion = ""
        codProducto = ""
        dirsucursal = ""
        vendedor = ""
        Dircliente = ""
        Telcliente = ""
        modalidadpago = ""

        Try
            sql = ""
            ' One row per sale line, in LINEANUMERO order. The sale, client, seller and branch
            ' columns repeat on every row, so the values kept after the loop come from the last
            ' row read. Because of the inner joins, a line without a matching product, client,
            ' seller or branch row is not returned.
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
                "ISNULL(IMPORTEDESCUENTO,0) AS IMPORTEDESCUENTO, VD.IMPORTELINEA AS IMPORTELINEA " & vbCrLf & _
                "FROM VENTAS V INNER JOIN  VENTASDETALLE VD ON V.CODVENTA = VD.CODVENTA " & vbCrLf & _
                "INNER JOIN PRODUCTOS P ON VD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                "INNER JOIN CLIENTES CL ON V.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                "INNER JOIN VENDEDOR VEN ON V.CODVENDEDOR = VEN.CODVENDEDOR " & vbCrLf & _
                "INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                "WHERE V.CODVENTA = " & Codventa & " ORDER BY LINEANUMERO "


            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            secuenciaTicket = 0
            TotalDescLinea = 0
            Do While dr.Read

                ' The line counter doubles as the flag for the early exit when nothing was read.
                secuenciaTicket = secuenciaTicket + 1
                codProducto = dr("CODPRODUCTO")
                txtprecio.Text = dr("PRECIOVENTA")
                txtprecio.TextoSQL(txtprecio.Text)
                txttotal.Text = dr("IMPORTELINEA")
                txttotal.TextoSQL(txttotal.Text)
                ' Running sum of the line amounts, read back from the formatted text. With the
                ' sale discount it gives TOTAL A PAGAR.
                total2 = total2 + txttotal.Text
                ' DESCUENTO is a sale-level total, so each row overwrites it with the same value.
                txtdescuentomodal.Text = dr("DESCUENTO")
                nrofactura = dr("NUMVENTA")
                nombreCliente = dr("CLIENTE")
                ruccliente = dr("RUC")
                idcliente = dr("CEDULA")
                sucursal = dr("SUCURSAL")
                dirsucursal = dr("DIRECCION")
                descripcion = dr("DESCRIPCION")
                fechaVenta = dr("FECHA")
                txtcantidad.Text = dr("CANTIDAD")
                txtcantidad.TextoSQL(txtcantidad.Text)
                vendedor = dr("DESVENDEDOR")
                totalexenta = dr("totalexenta")
                Dircliente = dr("DIRCLIENTE")
                Telcliente = dr("TELEFONO")
                modalidadpago = dr("MODALIDADPAGO")

                ''AGREGAR LINEAS A LOS TICKETS
                ticket1.AddItem(descripcion, "", "")

                Dim strprecio As String
                Dim strimporte As String
                strprecio = txtprecio.Text
                strimporte = txttotal.Text
                ' Commas are removed so the numeric columns keep fixed widths: quantity padded to
                ' 13, price to 9 and amount to 10 characters.
                strprecio = strprecio.Replace(",", "")
                strimporte = strimporte.Replace(",", "")
                ' Per-line discount amounts are summed, so after the last row txtdescuentoespecial
                ' holds the sale total of special discounts.
                TotalDescLinea += dr("IMPORTEDESCUENTO")
                txtdescuentoespecial.Text = TotalDescLinea
                ticket1.AddItem(CStr(Math.Round(dr("CANTIDAD"), 2)).PadLeft(13), "", strprecio.PadLeft(9) & strimporte.PadLeft(10))
                ' Only rates 5 and 10 feed a taxable total. Rate 0 and any other rate add nothing
                ' here, and the exempt total is taken from TOTALEXENTA instead.
                If dr("IVA") > 0 Then
                    Select Case dr("IVA")
                        Case 5
                            If dr("DESC") <> 0 Then
                                ' The taxable gross is price times quantity minus DESC percent of
                                ' it. For example, price 20000, quantity 3 and DESC 5 give 60000 -
                                ' 3000 = 57000, while ivacinco adds the 3000. Both running totals
                                ' are rounded to whole units after each line.
                                totalventagravadacinco = Math.Round(totalventagravadacinco + (dr("PRECIOVENTA") * dr("CANTIDAD") - (dr("PRECIOVENTA") * dr("DESC") / 100 * dr("CANTIDAD"))), 0)
                                ivacinco = Math.Round(ivacinco + dr("PRECIOVENTA") * dr("DESC") / 100 * dr("CANTIDAD"), 0)
                            Else
                                totalventagravadacinco = Math.Round(totalventagravadacinco + dr("PRECIOVENTA") * dr("CANTIDAD"), 0)
                                ivacinco = Math.Round(ivacinco + dr("PRECIOVENTA") * dr("DESC") / 100 * dr("CANTIDAD"), 0)
                            End If
                        ' The 10% branch accumulates in the same way into totalventagravadadiez
                        ' and ivadiez.
                        Case 10
                            If dr("DESC") <> 0 Then
                                totalventagravadadiez = Math.Round(totalventagravadadiez + (dr("PRECIOVENTA") * dr("CANTIDAD") - (dr("PRECIOVENTA") * dr("DESC") / 100 * dr("CANTIDAD"))), 0)
                                ivadiez = Math.Round(ivadiez + dr("PRECIOVENTA") * dr("DESC") / 100 * dr("CANTIDAD"), 0)
                            Else
                                totalventagravadadiez = Math.Round(totalventagravadadiez + dr("PRECIOVENTA") * dr("CANTIDAD"), 0)
                                ivadiez = Math.Round(ivadiez + dr("PRECIOVENTA") * dr("DESC") / 100 * dr("CANTIDAD"), 0)
                            End If

                    End Select

                End If

            Loop

        Catch ex As Exception
            ' A failure here is only shown. Finally still closes the reader and the connection,
            ' and a failure before the first row leaves the counter at 0, so the method exits
            ' without printing.
            MsgBox(ex.ToString)
        Finally
            dr.Close()
            ser.Cerrar(sqlc)
        End Try

        ' No ticket for a sale without lines, or whose lines could not be read.
        If secuenciaTicket = 0 Then Exit Sub

        txtcambio.Text = cambio


        ' MODALIDADPAGO "0" gives the cash heading and any other value the credit heading. These
        ' header lines are appended after the stamp lines already added.
        If modalidadpago = "0" Then
            ticket1.AddHeaderLine(RecortaCaracteres("F A C T U R A  C O N T A D O", 40))
        Else
            ticket1.AddHeaderLine(RecortaCaracteres("F A C T U R A  C R E D I T O", 40))
        End If

        ' The optional boleta text follows the date on the same line, and the whole line is cut to
        ' 40 characters.
        ticket1.AddSubHeaderLine(RecortaCaracteres("FECHA   : " & fechaVenta.Trim & " " & boleta, 40))
        ticket1.AddSubHeaderLine(RecortaCaracteres("NUMERO  : " & nrofactura.Trim, 40))
        ticket1.AddSubHeaderLine(RecortaCaracteres("CLIENTE : " & nombreCliente.Trim, 40))
        ' The client RUC is shown first, then the ID number, and XXXXX when both are empty.
        If ruccliente.Trim <> "" Then
            ticket1.AddSubHeaderLine("RUC/CI  : " & ruccliente)
        Else
            If idcliente = "" Then
                ticket1.AddSubHeaderLine("RUC/CI  : XXXXX")
            Else
                ticket1.AddSubHeaderLine("RUC/CI  : " & idcliente)
            End If

        End If


        ''Totales
        Dim total3 As Decimal = 0

        ' The amount due is the sum of the line amounts minus the sale discount rounded to the
        ' money decimals. For example, lines of 80000 and 45000 with a discount of 2500 give
        ' 125000 - 2500 = 122500.
        total3 = total2 - Math.Round(txtdescuentomodal.Text, candecimales)


        Dim txttotalmodal As TxtMoneda.TxtMoneda
        txttotalmodal = New TxtMoneda.TxtMoneda
        txttotalmodal.TxtMonedaDecimales = candecimales
        txttotalmodal.Text = total3
        txttotalmodal.TextoSQL(txttotalmodal.Text)
        ' The discount is printed with the same rounding that was used for the amount due.
        txtdescuentomodal.Text = Math.Round(txtdescuentomodal.Text, candecimales)
        txtdescuentomodal.TextoSQL(txtdescuentomodal.Text)
        ticket1.AddTotal("DESCUENTO", txtdescuentomodal.Text)

        ' The special-discount text loses its commas before printing. The same text is compared
        ' with zero further down to decide on the signature block.
        txtdescuentoespecial.TextoSQL(txtdescuentoespecial.Text)
        txtdescuentoespecial.Text = txtdescuentoespecial.Text.Replace(",", "")
        ticket1.AddTotal("DESCUENTO ESPECIAL", txtdescuentoespecial.Text)
        ''AGREGAR EL TOTAL A PAGAR EN EL TICKET

        ticket1.AddTotal("TOTAL A PAGAR", txttotalmodal.Text)
        ticket1.AddFooterLine("")
        ticket1.AddTotal(RecortaCaracteres("---------------------------------------", 40), "")
        ' The gross taxed at 10% is printed rounded to whole units.
        txttotalmodal.Text = Math.Round(totalventagravadadiez - importetotaldiez, 0)
        txttotalmodal.TextoSQL(txttotalmodal.Text)
        ticket1.AddTotal("TOTAL GRAVADA 10%", txttotalmodal.Text)

        ' Prices include VAT, so the tax is gross / 1.1 × 10 / 100, which equals gross / 11. For
        ' example, 220000 gives 20000.
        txttotalmodal.Text = Math.Round(((totalventagravadadiez - importetotaldiez) / 1.1) * 10 / 100, 0)
        txttotalmodal.TextoSQL(txttotalmodal.Text)
        ticket1.AddTotal("TOTAL I.V.A. 10%", txttotalmodal.Text)

        txttotalmodal.Text = Math.Round(totalventagravadacinco - importetotalcinco, 0)
        txttotalmodal.TextoSQL(txttotalmodal.Text)
        ticket1.AddTotal("TOTAL GRAVADA 5%", txttotalmodal.Text)

        ' The same extraction at 5% equals gross / 21. For example, 210000 gives 10000.
        txttotalmodal.Text = Math.Round(((totalventagravadacinco - importetotalcinco) / 1.05) * 5 / 100, 0)
        txttotalmodal.TextoSQL(txttotalmodal.Text)
        ticket1.AddTotal("TOTAL I.V.A. 5%", txttotalmodal.Text)

        Dim TotalIVA As Decimal
        ' The two already-rounded rate amounts are added, so the printed total always equals the
        ' sum of the two VAT lines. For example, 20000 + 10000 = 30000.
        TotalIVA = Math.Round(((totalventagravadadiez - importetotaldiez) / 1.1) * 10 / 100, 0) + Math.Round(((totalventagravadacinco - importetotalcinco) / 1.05) * 5 / 100, 0)
        txttotalmodal.Text = TotalIVA
        txttotalmodal.TextoSQL(txttotalmodal.Text)
        ticket1.AddTotal("TOTAL I.V.A.", txttotalmodal.Text)

        ' Math.Round without digits rounds to whole units, and midpoints go to the even value, so
        ' 2.5 becomes 2.
        txttotalmodal.Text = Math.Round(totalexenta)
        txttotalmodal.TextoSQL(txttotalmodal.Text)
        ticket1.AddTotal("TOTAL EXENTA", txttotalmodal.Text)

        ticket1.AddFooterLine("VENDEDOR : " & vendedor)
        ticket1.AddFooterLine("CAJERO   : " & Descobrador)

        ' The signature lines print when there is a special discount or the payment mode is 1. Or
        ' evaluates both sides, so MODALIDADPAGO must be numeric text for CDbl even when the
        ' discount is already positive.
        If txtdescuentoespecial.Text > 0 Or CDbl(modalidadpago) = 1 Then
            ticket1.AddFooterLine("")
            ticket1.AddFooterLine("FIRMA:_________________________________")
            ticket1.AddFooterLine("")
            ticket1.AddFooterLine("ACLARACION:____________________________")
            ticket1.AddFooterLine("")
            ticket1.AddFooterLine("C.I. Nro:______________________________")
            ticket1.AddFooterLine("")
            ticket1.AddFooterLine("CHAPA Nro:_____________________________")
        End If
        ticket1.AddFooterLine("")
        ' These lines label the printed copy for the client and the copy kept for the tax archive.
        ticket1.AddFooterLine("ORIGINAL : CLIENTE")
        ticket1.AddFooterLine("DUPLICADO: ARCHIVO TRIBUTARIO")
        ticket1.AddFooterLine("")
        ticket1.AddFooterLine(RecortaCaracteres("*MUCHAS GRACIAS POR SU COMPRA*", 40))
        ticket1.AddFooterLine("")
        ticket1.AddFooterLine(RecortaCaracteres("* * * * *", 40))
        ticket1.AddFooterLine("")
        ' If the printer name does not resolve, the built ticket is dropped without any message.
        If ticket1.PrinterExists(NombreImpresora) Then

            ticket1.PrintTicket(NombreImpresora)
        End If

    End Sub
End Class
