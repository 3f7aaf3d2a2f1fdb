' Saves, changes, deletes and reads one company's settings rows in CONFIGURACION, and reads that
' company's sales settings from VENTASCONFIG. Insertar and Modificar turn each string argument
' into SQL text: NULL for zero or empty input, a number written by Str, or a quoted string with
' doubled single quotes. They join these into one INSERT or UPDATE, and only the save time goes in
' as a parameter. Every method opens its connection through ser.Abrir and keeps it in the shared
' cnn field, so the fields hold only the latest call's objects. The reads close their connection
' after filling a DataSet, while the two Buscar methods return a reader on a connection they leave
' open.
Imports System.Data.SqlClient

Public Class Configuracion

    ''' <summary>
    ''' Each method gets its open connection from Abrir on this object. BuscarConfiguracion and
    ''' BuscarConfiguracionStock replace it with a new instance, and later calls on the same
    ''' Configuracion then use that one.
    ''' </summary>
    Dim ser As BD.ABD = New BD.ABD()
    ''' <summary>
    ''' Insertar takes the value returned by MaximoMas1 on this object as the key of the row it
    ''' inserts.
    ''' </summary>
    Dim max As Funcion.Funcion = New Funcion.Funcion
    ''' <summary>
    ''' Each method builds its statement text in this field, so the text from one call is
    ''' overwritten by the next.
    ''' </summary>
    Dim sql As String
    ''' <summary>
    ''' The command and reader fields hold only the latest call's objects. A reader already handed
    ''' to a caller stays that caller's, even after a later call reassigns dr.
    ''' </summary>
    Dim cmd As SqlCommand
    Dim ds As DataSet
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    ''' <summary>
    ''' Holds the connection of the latest call. Insertar, Eliminar and Modificar close it in
    ''' Finally. The two DsRecorrer methods close it after Fill. The Buscar methods leave it open
    ''' because their returned reader still reads through it.
    ''' </summary>
    Dim cnn As SqlConnection

    'generación de codigo
    Dim codPlanes As Long
    Dim fecha As DateTime
    Dim fechaGrabacion As DateTime


    Public Function Insertar(ByVal codConfiguracion As Long, ByVal codigo_usuario As Integer, ByVal codigo_empresa As Long, _
                             ByVal canDecimalesImporte As String, ByVal canDecimalesCantidad As String, _
                             ByVal Moneda1 As String, ByVal Moneda2 As String, _
                             ByVal Producto1 As String, ByVal Producto2 As String, _
                             ByVal Producto3 As String, ByVal Producto4 As String, _
                             ByVal Producto5 As String, ByVal CalcIva As String, ByVal CalcDesc As String, _
                             ByVal PorcenDesc As String, ByVal ConCostopp As String, ByVal Costuc As String, _
                             ByVal Color1 As String, ByVal Color2 As String, _
                             ByVal Color3 As String, ByVal Color4 As String, _
                             ByVal Color5 As String, ByVal Color6 As String, _
                             ByVal Color7 As String, ByVal Color8 As String, ByVal Color9 As String, _
                             ByVal Color10 As String, ByVal Tamano1 As String, ByVal Tamano2 As String, _
                             ByVal Tamano3 As String, ByVal Tamano4 As String, ByVal Tamano5 As String, _
                             ByVal Tamano6 As String, ByVal FormatoFecha As String, ByVal ConCompras As String, _
                             ByVal ConVentas As String, ByVal ConCaja As String, _
                             ByVal ConCobros As String, ByVal ConPagos As String, _
                             ByVal ConBancos As String, ByVal ConDevo As String, _
                             ByVal ConTransfer As String, ByVal ConAjuste As String, _
                             ByVal ConTarje As String, ByVal ConDebito As String, _
                             ByVal ConCredito As String, ByVal ConRetenPro As String, _
                             ByVal ConRetenCli As String, ByVal CueDifCamPago As String, _
                             ByVal CueDifCamCobro As String) As Long
        'generación de codigo
        cnn = New SqlConnection
        ' The connection must be open before the key lookup, because MaximoMas1 runs on it. This
        ' line and the lookup sit outside the Try, so a failure here reaches the caller as an
        ' exception and not as a return of 0.
        cnn = ser.Abrir()
        ' The caller's codConfiguracion is discarded and replaced by the lookup result, so the key
        ' passed in never reaches the database.
        codConfiguracion = max.MaximoMas1("CODCONFIGURACION", "CONFIGURACION", cnn)
        ' A zero from MaximoMas1 becomes key 1.
        If codConfiguracion = 0 Then codConfiguracion = 1

        ' The save time is sent as a typed parameter, so no regional date format is involved.
        fechaGrabacion = Now

        ' Any exception from the conversions, the statement text or the server shows the full
        ' exception text in a message box and returns 0 in place of the key. Finally still closes
        ' the connection.
        Try
            ' Val reads the leading number of the text, and Val("") and Val("abc") are 0, so
            ' empty, zero and non-numeric input are all stored as NULL. Otherwise Str writes the
            ' number with a period decimal point and a leading space for positive values: "2"
            ' gives " 2", "12abc" gives " 12", "-3" gives "-3".
            If Val(canDecimalesImporte) = 0 Then
                canDecimalesImporte = "NULL"
            Else
                canDecimalesImporte = Str(Val(canDecimalesImporte))
            End If
            If Val(canDecimalesCantidad) = 0 Then
                canDecimalesCantidad = "NULL"
            Else
                canDecimalesCantidad = Str(Val(canDecimalesCantidad))
            End If
            ' The two currency codes follow the numeric rule. On read, DsRecorrerDescripcion and
            ' BuscarConfiguracion return the NUMMONEDA of the MONEDA row with this code, and a
            ' space trimmed to empty text when the code is NULL or has no match.
            If Val(Moneda1) = 0 Then
                Moneda1 = "NULL"
            Else
                Moneda1 = Str(Val(Moneda1))
            End If
            If Val(Moneda2) = 0 Then
                Moneda2 = "NULL"
            Else
                Moneda2 = Str(Val(Moneda2))
            End If
            ' A text field that is exactly empty becomes NULL. Any other text is wrapped in single
            ' quotes, with each embedded quote doubled so the literal ends where intended: O'Neil
            ' becomes 'O''Neil'. Text of only spaces is not empty and is stored as given.
            If Producto1 = "" Then
                Producto1 = "NULL"
            Else
                Producto1 = "'" & Replace(Producto1, "'", "''") & "'"
            End If
            If Producto2 = "" Then
                Producto2 = "NULL"
            Else
                Producto2 = "'" & Replace(Producto2, "'", "''") & "'"
            End If
            If Producto3 = "" Then
                Producto3 = "NULL"
            Else
                Producto3 = "'" & Replace(Producto3, "'", "''") & "'"
            End If
            If Producto4 = "" Then
                Producto4 = "NULL"
            Else
                Producto4 = "'" & Replace(Producto4, "'", "''") & "'"
            End If
            If Producto5 = "" Then
                Producto5 = "NULL"
            Else
                Producto5 = "'" & Replace(Producto5, "'", "''") & "'"
            End If
            ' Same numeric rule as above. The read queries return NULL here as '0', so storing 0
            ' and storing NULL look the same to a reader.
            If Val(CalcIva) = 0 Then
                CalcIva = "NULL"
            Else
                CalcIva = Str(Val(CalcIva))
            End If
            If Val(CalcDesc) = 0 Then
                CalcDesc = "NULL"
            Else
                CalcDesc = Str(Val(CalcDesc))
            End If
            ' es-PY writes the percentage with a decimal comma, and Val reads only a period.
            PorcenDesc = Replace(PorcenDesc, ",", ".")
            ' After the comma is replaced, "12,5" reads as 12.5 and is written as " 12.5". "0,0"
            ' reads as 0 and is stored as NULL.
            If Val(PorcenDesc) = 0 Then
                PorcenDesc = "NULL"
            Else
                PorcenDesc = Str(Val(PorcenDesc))
            End If
            If Val(ConCostopp) = 0 Then
                ConCostopp = "NULL"
            Else
                ConCostopp = Str(Val(ConCostopp))
            End If
            If Val(Costuc) = 0 Then
                Costuc = "NULL"
            Else
                Costuc = Str(Val(Costuc))
            End If
            ' The ten colour fields follow the same empty-or-quoted text rule as the product
            ' fields.
            If Color1 = "" Then
                Color1 = "NULL"
            Else
                Color1 = "'" & Replace(Color1, "'", "''") & "'"
            End If
            If Color2 = "" Then
                Color2 = "NULL"
            Else
                Color2 = "'" & Replace(Color2, "'", "''") & "'"
            End If
            If Color3 = "" Then
                Color3 = "NULL"
            Else
                Color3 = "'" & Replace(Color3, "'", "''") & "'"
            End If
            If Color4 = "" Then
                Color4 = "NULL"
            Else
                Color4 = "'" & Replace(Color4, "'", "''") & "'"
            End If
            If Color5 = "" Then
                Color5 = "NULL"
            Else
                Color5 = "'" & Replace(Color5, "'", "''") & "'"
            End If
            If Color6 = "" Then
                Color6 = "NULL"
            Else
                Color6 = "'" & Replace(Color6, "'", "''") & "'"
            End If
            If Color7 = "" Then
                Color7 = "NULL"
            Else
                Color7 = "'" & Replace(Color7, "'", "''") & "'"
            End If
            If Color8 = "" Then
                Color8 = "NULL"
            Else
                Color8 = "'" & Replace(Color8, "'", "''") & "'"
            End If
            If Color9 = "" Then
                Color9 = "NULL"
            Else
                Color9 = "'" & Replace(Color9, "'", "''") & "'"
            End If
            If Color10 = "" Then
                Color10 = "NULL"
            Else
                Color10 = "'" & Replace(Color10, "'", "''") & "'"
            End If
            ' The six size fields follow the numeric rule. On read, a NULL size comes back as '8',
            ' so a blank or zero size entered here reads back as 8, not as 0.
            If Val(Tamano1) = 0 Then
                Tamano1 = "NULL"
            Else
                Tamano1 = Str(Val(Tamano1))
            End If
            If Val(Tamano2) = 0 Then
                Tamano2 = "NULL"
            Else
                Tamano2 = Str(Val(Tamano2))
            End If
            If Val(Tamano3) = 0 Then
                Tamano3 = "NULL"
            Else
                Tamano3 = Str(Val(Tamano3))
            End If
            If Val(Tamano4) = 0 Then
                Tamano4 = "NULL"
            Else
                Tamano4 = Str(Val(Tamano4))
            End If
            If Val(Tamano5) = 0 Then
                Tamano5 = "NULL"
            Else
                Tamano5 = Str(Val(Tamano5))
            End If
            If Val(Tamano6) = 0 Then
                Tamano6 = "NULL"
            Else
                Tamano6 = Str(Val(Tamano6))
            End If
            ' Date format text follows the quoted rule. The read queries only rtrim this column
            ' without isnull, so a NULL stored here reaches the caller as DBNull, not as empty
            ' text.
            If FormatoFecha = "" Then
                FormatoFecha = "NULL"
            Else
                FormatoFecha = "'" & Replace(FormatoFecha, "'", "''") & "'"
            End If
            ' Every Con field and the two CueDifCam fields below follow the numeric rule. On read,
            ' isnull turns each NULL back into '0'.
            If Val(ConCompras) = 0 Then
                ConCompras = "NULL"
            Else
                ConCompras = Str(Val(ConCompras))
            End If
            If Val(ConVentas) = 0 Then
                ConVentas = "NULL"
            Else
                ConVentas = Str(Val(ConVentas))
            End If
            If Val(ConCaja) = 0 Then
                ConCaja = "NULL"
            Else
                ConCaja = Str(Val(ConCaja))
            End If
            If Val(ConCobros) = 0 Then
                ConCobros = "NULL"
            Else
                ConCobros = Str(Val(ConCobros))
            End If
            If Val(ConPagos) = 0 Then
                ConPagos = "NULL"
            Else
                ConPagos = Str(Val(ConPagos))
            End If
            If Val(ConBancos) = 0 Then
                ConBancos = "NULL"
            Else
                ConBancos = Str(Val(ConBancos))
            End If
            If Val(ConDevo) = 0 Then
                ConDevo = "NULL"
            Else
                ConDevo = Str(Val(ConDevo))
            End If
            If Val(ConTransfer) = 0 Then
                ConTransfer = "NULL"
            Else
                ConTransfer = Str(Val(ConTransfer))
            End If
            If Val(ConAjuste) = 0 Then
                ConAjuste = "NULL"
            Else
                ConAjuste = Str(Val(ConAjuste))
            End If
            If Val(ConTarje) = 0 Then
                ConTarje = "NULL"
            Else
                ConTarje = Str(Val(ConTarje))
            End If
            If Val(ConDebito) = 0 Then
                ConDebito = "NULL"
            Else
                ConDebito = Str(Val(ConDebito))
            End If
            If Val(ConCredito) = 0 Then
                ConCredito = "NULL"
            Else
                ConCredito = Str(Val(ConCredito))
            End If
            If Val(ConRetenPro) = 0 Then
                ConRetenPro = "NULL"
            Else
                ConRetenPro = Str(Val(ConRetenPro))
            End If
            If Val(ConRetenCli) = 0 Then
                ConRetenCli = "NULL"
            Else
                ConRetenCli = Str(Val(ConRetenCli))
            End If
            ' This value and CueDifCamCobro are matched against PLANCUENTAS.CODPLANCUENTA in the
            ' read queries, which return that account's code, number and description. The results
            ' are '0', '0' and empty text when the value is NULL or matches no account.
            If Val(CueDifCamPago) = 0 Then
                CueDifCamPago = "NULL"
            Else
                CueDifCamPago = Str(Val(CueDifCamPago))
            End If
            If Val(CueDifCamCobro) = 0 Then
                CueDifCamCobro = "NULL"
            Else
                CueDifCamCobro = Str(Val(CueDifCamCobro))
            End If


            ' The column list and the VALUES list both have 51 entries and pair up by position:
            ' ConCostopp goes to COSTOPP, Costuc to COSTOUC, ConDebito to CONNDEBITO and
            ' ConCredito to CONNCREDITO. Adding or moving a column means changing both lists in
            ' the same place. Only FECGRA is a parameter. Every other value is already finished
            ' SQL text, for example "VALUES (7, 3, 1,  2, NULL, ...".
            sql = ""
            sql = "INSERT INTO CONFIGURACION(CODCONFIGURACION, CODUSUARIO, CODEMPRESA, CANDECIMALESIMPORTE, CANDECIMALESCANTIDAD, " & _
                    "MONEDA1, MONEDA2, PRODUCTO1, PRODUCTO2, PRODUCTO3, PRODUCTO4, PRODUCTO5, CALCIVA, CALCDESC, " & _
                    "PORCENDESC, COSTOPP, COSTOUC, COLOR1, COLOR2, COLOR3, COLOR4, COLOR5, COLOR6, COLOR7, COLOR8, COLOR9, COLOR10, " & _
                    "TAMANO1, TAMANO2, TAMANO3, TAMANO4, TAMANO5, TAMANO6, FORMATOFECHA, FECGRA, " & _
                    "CONCOMPRAS, CONVENTAS, CONCAJA, CONCOBROS, CONPAGOS, CONBANCOS, CONDEVO, CONTRANSFER, CONAJUSTE, " & _
                    "CONTARJE, CONNDEBITO, CONNCREDITO, CONRETENPRO, CONRETENCLI, CUEDIFCAMPAGO, CUEDIFCAMCOBRO) " & _
                    "VALUES (" & codConfiguracion & ", " & codigo_usuario & ", " & codigo_empresa & _
                    ", " & canDecimalesImporte & ", " & canDecimalesCantidad & _
                    ", " & Moneda1 & ", " & Moneda2 & ", " & Producto1 & ", " & Producto2 & _
                    "," & Producto3 & ", " & Producto4 & ", " & Producto5 & "," & CalcIva & ", " & CalcDesc & ", " & PorcenDesc & _
                    ", " & ConCostopp & ", " & Costuc & ", " & Color1 & ", " & Color2 & ", " & Color3 & ", " & Color4 & _
                    ", " & Color5 & ", " & Color6 & ", " & Color7 & ", " & Color8 & ", " & Color9 & ", " & Color10 & _
                    ", " & Tamano1 & ", " & Tamano2 & ", " & Tamano3 & ", " & Tamano4 & ", " & Tamano5 & ", " & Tamano6 & _
                    ", " & FormatoFecha & ", @FECGRA, " & ConCompras & ", " & ConVentas & _
                    ", " & ConCaja & ", " & ConCobros & ", " & ConPagos & ", " & ConBancos & ", " & ConDevo & ", " & ConTransfer & _
                     ", " & ConAjuste & ", " & ConTarje & ", " & ConDebito & ", " & ConCredito & _
                     ", " & ConRetenPro & ", " & ConRetenCli & ", " & CueDifCamPago & ", " & CueDifCamCobro & ")"

            ' The command runs on the connection already used for the key lookup, with no
            ' transaction between the lookup and the insert.
            cmd = New SqlCommand(sql, cnn)
            ' AddWithValue takes the parameter type from the value, so a DateTime goes to the
            ' server without any regional date text.
            cmd.Parameters.AddWithValue("@FECGRA", fechaGrabacion)
            ' The affected row count is not read, so success means only that the server raised no
            ' error.
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return 0
        Finally
            ' Finally runs after the Return 0 in Catch as well, and that return value is kept.
            cnn.Close()
        End Try
        ' The returned key is the one computed before the insert, not a value read back from the
        ' table.
        Return codConfiguracion
    End Function

    ''' <summary>
    ''' Deletes the row whose CODCONFIGURACION equals the given text. It returns False on any
    ''' exception and True otherwise, including when no row matched. The text goes in as a string
    ''' parameter, so the server converts it to the column type, and a conversion error is caught
    ''' and returns False like any other. Abrir runs before the Try, so a failure to open reaches
    ''' the caller.
    ''' </summary>
    Public Function Eliminar(ByVal valor_de_la_clave_primaria As String) As Boolean
        'aqui se pasa debe pasar el campo clave
        cnn = ser.Abrir()
        sql = ""
        Try
            sql = "DELETE FROM CONFIGURACION WHERE CODCONFIGURACION = @CODCONFIGURACION"
            cmd = New SqlCommand(sql, cnn)
            ' Trim is inside the Try, so passing Nothing raises an exception that is caught and
            ' returns False.
            cmd.Parameters.AddWithValue("@CODCONFIGURACION", valor_de_la_clave_primaria.Trim)
            cmd.ExecuteNonQuery()
        Catch
            Return False
        Finally
            ' The connection is closed on both the True and the False path.
            cnn.Close()
        End Try
        Return True
    End Function
    ''AQUI SE DEBE PONER LOS PARAMETROS DE LOS CAMPOS DE LA TABLA
    Public Function Modificar(ByVal codConfiguracion As Long, ByVal codigo_usuario As Integer, ByVal codigo_empresa As Long, _
                                 ByVal canDecimalesImporte As String, ByVal canDecimalesCantidad As String, _
                                 ByVal Moneda1 As String, ByVal Moneda2 As String, _
                                 ByVal Producto1 As String, ByVal Producto2 As String, _
                                 ByVal Producto3 As String, ByVal Producto4 As String, _
                                 ByVal Producto5 As String, ByVal CalcIva As String, ByVal CalcDesc As String, _
                                 ByVal PorcenDesc As String, ByVal ConCostopp As String, ByVal Costuc As String, _
                                 ByVal Color1 As String, ByVal Color2 As String, _
                                 ByVal Color3 As String, ByVal Color4 As String, _
                                 ByVal Color5 As String, ByVal Color6 As String, _
                                 ByVal Color7 As String, ByVal Color8 As String, ByVal Color9 As String, _
                                 ByVal Color10 As String, ByVal Tamano1 As String, ByVal Tamano2 As String, _
                                 ByVal Tamano3 As String, ByVal Tamano4 As String, ByVal Tamano5 As String, _
                                 ByVal Tamano6 As String, ByVal FormatoFecha As String, ByVal ConCompras As String, _
                                 ByVal ConVentas As String, ByVal ConCaja As String, _
                                 ByVal ConCobros As String, ByVal ConPagos As String, _
                                 ByVal ConBancos As String, ByVal ConDevo As String, _
                                 ByVal ConTransfer As String, ByVal ConAjuste As String, _
                                 ByVal ConTarje As String, ByVal ConDebito As String, _
                                 ByVal ConCredito As String, ByVal ConRetenPro As String, _
                                 ByVal ConRetenCli As String, ByVal CueDifCamPago As String, _
                                 ByVal CueDifCamCobro As String) As Boolean
        ' Modificar overwrites one row, found by CODCONFIGURACION alone. Its CODEMPRESA is left as
        ' stored. The connection and save time are set before the Try, so a failure in Abrir
        ' reaches the caller instead of returning False.
        cnn = New SqlConnection
        cnn = ser.Abrir()
        ' FECGRA is overwritten with this time on every change, so it records the last save, not
        ' the first.
        fechaGrabacion = Now
        Try
            ' As in Insertar, Val reads each number, so zero, empty and non-numeric input are
            ' stored as NULL.
            If Val(canDecimalesImporte) = 0 Then
                canDecimalesImporte = "NULL"
            Else
                canDecimalesImporte = Str(Val(canDecimalesImporte))
            End If
            If Val(canDecimalesCantidad) = 0 Then
                canDecimalesCantidad = "NULL"
            Else
                canDecimalesCantidad = Str(Val(canDecimalesCantidad))
            End If
            If Val(Moneda1) = 0 Then
                Moneda1 = "NULL"
            Else
                Moneda1 = Str(Val(Moneda1))
            End If
            If Val(Moneda2) = 0 Then
                Moneda2 = "NULL"
            Else
                Moneda2 = Str(Val(Moneda2))
            End If
            ' Product, colour and date-format text use the same rule as in Insertar: empty text
            ' becomes NULL, and other text is quoted with its single quotes doubled.
            If Producto1 = "" Then
                Producto1 = "NULL"
            Else
                Producto1 = "'" & Replace(Producto1, "'", "''") & "'"
            End If
            If Producto2 = "" Then
                Producto2 = "NULL"
            Else
                Producto2 = "'" & Replace(Producto2, "'", "''") & "'"
            End If
            If Producto3 = "" Then
                Producto3 = "NULL"
            Else
                Producto3 = "'" & Replace(Producto3, "'", "''") & "'"
            End If
            If Producto4 = "" Then
                Producto4 = "NULL"
            Else
                Producto4 = "'" & Replace(Producto4, "'", "''") & "'"
            End If
            If Producto5 = "" Then
                Producto5 = "NULL"
            Else
                Producto5 = "'" & Replace(Producto5, "'", "''") & "'"
            End If
            If Val(CalcIva) = 0 Then
                CalcIva = "NULL"
            Else
                CalcIva = Str(Val(CalcIva))
            End If
            If Val(CalcDesc) = 0 Then
                CalcDesc = "NULL"
            Else
                CalcDesc = Str(Val(CalcDesc))
            End If
            ' es-PY writes the percentage with a decimal comma, and Val reads only a period.
            PorcenDesc = Replace(PorcenDesc, ",", ".")
            ' "7,5" becomes "7.5" and is written " 7.5". An empty or zero percentage clears the
            ' stored value to NULL.
            If Val(PorcenDesc) = 0 Then
                PorcenDesc = "NULL"
            Else
                PorcenDesc = Str(Val(PorcenDesc))
            End If
            If Val(ConCostopp) = 0 Then
                ConCostopp = "NULL"
            Else
                ConCostopp = Str(Val(ConCostopp))
            End If
            If Val(Costuc) = 0 Then
                Costuc = "NULL"
            Else
                Costuc = Str(Val(Costuc))
            End If
            If Color1 = "" Then
                Color1 = "NULL"
            Else
                Color1 = "'" & Replace(Color1, "'", "''") & "'"
            End If
            If Color2 = "" Then
                Color2 = "NULL"
            Else
                Color2 = "'" & Replace(Color2, "'", "''") & "'"
            End If
            If Color3 = "" Then
                Color3 = "NULL"
            Else
                Color3 = "'" & Replace(Color3, "'", "''") & "'"
            End If
            If Color4 = "" Then
                Color4 = "NULL"
            Else
                Color4 = "'" & Replace(Color4, "'", "''") & "'"
            End If
            If Color5 = "" Then
                Color5 = "NULL"
            Else
                Color5 = "'" & Replace(Color5, "'", "''") & "'"
            End If
            If Color6 = "" Then
                Color6 = "NULL"
            Else
                Color6 = "'" & Replace(Color6, "'", "''") & "'"
            End If
            If Color7 = "" Then
                Color7 = "NULL"
            Else
                Color7 = "'" & Replace(Color7, "'", "''") & "'"
            End If
            If Color8 = "" Then
                Color8 = "NULL"
            Else
                Color8 = "'" & Replace(Color8, "'", "''") & "'"
            End If
            If Color9 = "" Then
                Color9 = "NULL"
            Else
                Color9 = "'" & Replace(Color9, "'", "''") & "'"
            End If
            If Color10 = "" Then
                Color10 = "NULL"
            Else
                Color10 = "'" & Replace(Color10, "'", "''") & "'"
            End If
            ' A blank or zero size becomes NULL here, and the read queries show it as '8'
            ' afterwards.
            If Val(Tamano1) = 0 Then
                Tamano1 = "NULL"
            Else
                Tamano1 = Str(Val(Tamano1))
            End If
            If Val(Tamano2) = 0 Then
                Tamano2 = "NULL"
            Else
                Tamano2 = Str(Val(Tamano2))
            End If
            If Val(Tamano3) = 0 Then
                Tamano3 = "NULL"
            Else
                Tamano3 = Str(Val(Tamano3))
            End If
            If Val(Tamano4) = 0 Then
                Tamano4 = "NULL"
            Else
                Tamano4 = Str(Val(Tamano4))
            End If
            If Val(Tamano5) = 0 Then
                Tamano5 = "NULL"
            Else
                Tamano5 = Str(Val(Tamano5))
            End If
            If Val(Tamano6) = 0 Then
                Tamano6 = "NULL"
            Else
                Tamano6 = Str(Val(Tamano6))
            End If
            If FormatoFecha = "" Then
                FormatoFecha = "NULL"
            Else
                FormatoFecha = "'" & Replace(FormatoFecha, "'", "''") & "'"
            End If
            If Val(ConCompras) = 0 Then
                ConCompras = "NULL"
            Else
                ConCompras = Str(Val(ConCompras))
            End If
            If Val(ConVentas) = 0 Then
                ConVentas = "NULL"
            Else
                ConVentas = Str(Val(ConVentas))
            End If
            If Val(ConCaja) = 0 Then
                ConCaja = "NULL"
            Else
                ConCaja = Str(Val(ConCaja))
            End If
            If Val(ConCobros) = 0 Then
                ConCobros = "NULL"
            Else
                ConCobros = Str(Val(ConCobros))
            End If
            If Val(ConPagos) = 0 Then
                ConPagos = "NULL"
            Else
                ConPagos = Str(Val(ConPagos))
            End If
            If Val(ConBancos) = 0 Then
                ConBancos = "NULL"
            Else
                ConBancos = Str(Val(ConBancos))
            End If
            If Val(ConDevo) = 0 Then
                ConDevo = "NULL"
            Else
                ConDevo = Str(Val(ConDevo))
            End If
            If Val(ConTransfer) = 0 Then
                ConTransfer = "NULL"
            Else
                ConTransfer = Str(Val(ConTransfer))
            End If
            If Val(ConAjuste) = 0 Then
                ConAjuste = "NULL"
            Else
                ConAjuste = Str(Val(ConAjuste))
            End If
            If Val(ConTarje) = 0 Then
                ConTarje = "NULL"
            Else
                ConTarje = Str(Val(ConTarje))
            End If
            If Val(ConDebito) = 0 Then
                ConDebito = "NULL"
            Else
                ConDebito = Str(Val(ConDebito))
            End If
            If Val(ConCredito) = 0 Then
                ConCredito = "NULL"
            Else
                ConCredito = Str(Val(ConCredito))
            End If
            If Val(ConRetenPro) = 0 Then
                ConRetenPro = "NULL"
            Else
                ConRetenPro = Str(Val(ConRetenPro))
            End If
            If Val(ConRetenCli) = 0 Then
                ConRetenCli = "NULL"
            Else
                ConRetenCli = Str(Val(ConRetenCli))
            End If
            If Val(CueDifCamPago) = 0 Then
                CueDifCamPago = "NULL"
            Else
                CueDifCamPago = Str(Val(CueDifCamPago))
            End If
            If Val(CueDifCamCobro) = 0 Then
                CueDifCamCobro = "NULL"
            Else
                CueDifCamCobro = Str(Val(CueDifCamCobro))
            End If


            ' Each listed column is assigned, so a blank or zero argument clears that column to
            ' NULL rather than keeping its old value. Callers must pass the full current
            ' configuration, not only the changed fields. The key is joined in as a Long, giving
            ' text such as "WHERE CODCONFIGURACION = 7". A key that matches no row updates nothing
            ' and still returns True.
            sql = ""
            sql = "UPDATE CONFIGURACION SET CODUSUARIO = " & codigo_usuario & ", CANDECIMALESIMPORTE = " & canDecimalesImporte & ", CANDECIMALESCANTIDAD = " & _
                    canDecimalesCantidad & ", MONEDA1  = " & Moneda1 & " , " & " MONEDA2 = " & Moneda2 & " , PRODUCTO1  = " & Producto1 & _
                    ", PRODUCTO2 = " & Producto2 & " , PRODUCTO3 = " & Producto3 & ", PRODUCTO4 = " & Producto4 & ", PRODUCTO5 = " & Producto5 & _
                    ", CALCIVA = " & CalcIva & ", CALCDESC = " & CalcDesc & " , PORCENDESC = " & PorcenDesc & ", COSTOPP = " & ConCostopp & _
                    ", COSTOUC = " & Costuc & " , COLOR1 = " & Color1 & ", COLOR2 = " & Color2 & ", COLOR3 = " & Color3 & ", COLOR4 = " & Color4 & _
                     ", COLOR5 = " & Color5 & ", COLOR6 = " & Color6 & ", COLOR7 = " & Color7 & ", COLOR8 = " & Color8 & ", COLOR9 = " & Color9 & _
                    ", COLOR10 = " & Color10 & " , TAMANO1 = " & Tamano1 & ", TAMANO2 = " & Tamano2 & ", TAMANO3 = " & Tamano3 & ", TAMANO4 = " & Tamano4 & _
                     ", TAMANO5 = " & Tamano5 & ", TAMANO6 =" & Tamano6 & ", FORMATOFECHA = " & FormatoFecha & ", FECGRA = @FECGRA, CUEDIFCAMPAGO = " & _
                     CueDifCamPago & ", CUEDIFCAMCOBRO = " & CueDifCamCobro & ", CONCOMPRAS = " & ConCompras & " , CONVENTAS = " & ConVentas & ", CONCAJA = " & _
                     ConCaja & ", CONCOBROS = " & ConCobros & ", CONPAGOS = " & ConPagos & ", CONBANCOS = " & ConBancos & ", CONDEVO = " & ConDevo & _
                     ", CONTRANSFER = " & ConTransfer & " , CONAJUSTE = " & ConAjuste & ", CONTARJE = " & ConTarje & ", CONNDEBITO = " & ConDebito & _
                     ", CONNCREDITO = " & ConCredito & ", CONRETENPRO = " & ConRetenPro & ", CONRETENCLI = " & ConRetenCli & _
                        " WHERE CODCONFIGURACION = " & codConfiguracion & ""

            ' As in Insertar, only @FECGRA is bound. Every other value is already SQL text.
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@FECGRA", fechaGrabacion)
            ' The affected row count is ignored, so True does not prove that a row was changed.
            cmd.ExecuteNonQuery()
        Catch
            ' Unlike Insertar, a failure here shows no message. The caller only sees False.
            Return False
        Finally
            cnn.Close()
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Returns a DataSet whose single table, named Table by Fill, lists the CODCONFIGURACION of
    ''' each row for the company, and is empty when there is none. There is no Try, so an error in
    ''' Abrir or Fill reaches the caller and the Close below is skipped.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo_empresa As Long) As DataSet
        'Creamos un objeto de acciso a datos (Sql Adapter) que actua de canal de entre la base de datos y un Dataset
        cnn = New SqlConnection
        cnn = ser.Abrir()
        da = New SqlDataAdapter
        ' The company code is a Long joined into the text, so only digits and a possible minus
        ' sign reach the statement.
        da = New SqlDataAdapter("SELECT CODCONFIGURACION FROM CONFIGURACION WHERE CODEMPRESA = " & codigo_empresa & "", cnn)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        Return ds

    End Function

    ''' <summary>
    ''' Returns one row per configuration of the company, with each NULL replaced and most columns
    ''' turned into trimmed text. The search code argument does not appear in the query; rows are
    ''' chosen by company alone. On an exception it shows a message box and reaches End Function,
    ''' which returns Nothing, so callers must check for Nothing.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As Long, ByVal codigo_empresa As Long) As DataSet
        Try
            'creamos un dataadapter para traer los datos
            cnn = New SqlConnection
            cnn = ser.Abrir()
            da = New SqlDataAdapter
            sql = ""
            ' rtrim turns numeric columns into text, so CALCIVA 1 arrives as the string '1'.
            ' CODEMPRESA and CANDECIMALESCANTIDAD are not trimmed and keep their column type. Text
            ' columns default to ' ', which rtrim reduces to empty text. Sizes default to 8. The
            ' currency columns carry the looked-up NUMMONEDA, not the stored code.
            sql = "SELECT C.CODCONFIGURACION, ISNULL(C.CODEMPRESA, 0) AS CODEMPRESA, rtrim(isnull(C.CANDECIMALESIMPORTE,0)) as CANDECIMALESIMPORTE ," & _
                        " isnull(C.CANDECIMALESCANTIDAD, 0) as CANDECIMALESCANTIDAD, " & _
                        " rtrim(isnull(C.PRODUCTO1, ' ')) as PRODUCTO1, rtrim(isnull(C.PRODUCTO2, ' ')) as PRODUCTO2, rtrim(isnull(C.PRODUCTO3, ' ')) as PRODUCTO3, " & _
                        " rtrim(isnull(C.PRODUCTO4, ' ')) as PRODUCTO4, rtrim(isnull(C.PRODUCTO5, ' ')) as PRODUCTO5, " & _
                        "rtrim(isnull((SELECT RTRIM(M.NUMMONEDA) AS MONEDA11 FROM MONEDA M WHERE C.MONEDA1 = M.CODMONEDA), ' ')) AS MONEDA1, " & _
                        " rtrim(isnull((SELECT RTRIM(M.NUMMONEDA) AS MONEDA11 FROM MONEDA M WHERE C.MONEDA1 = M.CODMONEDA), ' ')) AS MONEDA1, " & _
                        " rtrim(isnull((SELECT RTRIM(M.NUMMONEDA) AS MONEDA12 FROM MONEDA M WHERE C.MONEDA2 = M.CODMONEDA), ' ')) AS MONEDA2, " & _
                        " rtrim(isnull(C.CALCIVA, 0)) as CALCIVA, rtrim(isnull(C. CALCDESC, 0)) as CALCDESC, rtrim(isnull(C.PORCENDESC, 0 )) as PORCENDESC,  " & _
                        " rtrim(isnull(C.COSTOPP, 0)) as COSTOPP, rtrim(isnull(C.COSTOUC, 0)) as COSTOUC, rtrim(isnull(C.COLOR1, ' ')) as COLOR1, " & _
                        " rtrim(isnull(C.COLOR2, ' ')) as COLOR2, rtrim(isnull(C.COLOR3, ' ')) as COLOR3, rtrim(isnull(C.COLOR4, ' ')) as COLOR4, " & _
                        " rtrim(isnull(C.COLOR5, ' ')) as COLOR5, rtrim(isnull(C.COLOR6, ' ')) as COLOR6, rtrim(isnull(C.COLOR7, ' ')) as COLOR7, rtrim(isnull(C.COLOR8, ' ')) as COLOR8, rtrim(isnull(C.COLOR9, ' ')) as COLOR9, rtrim(isnull(C.COLOR10, ' ')) as COLOR10,  " & _
                        "rtrim(isnull(C.TAMANO1, 8)) as TAMANO1, rtrim(isnull(C.TAMANO2, 8)) as TAMANO2, rtrim(isnull(C.TAMANO3, 8)) as TAMANO3, rtrim(isnull(C.TAMANO4, 8)) as TAMANO4, rtrim(isnull(C.TAMANO5, 8)) as TAMANO5, rtrim(isnull(C.TAMANO6, 8)) as TAMANO6, rtrim(C.FORMATOFECHA) as FORMATOFECHA, " & _
                        "rtrim(isnull(C.CONCOMPRAS, 0)) as CONCOMPRAS, rtrim(isnull(C.CONVENTAS, 0)) as CONVENTAS, " & _
                        " rtrim(isnull(C.CONCAJA, 0)) as CONCAJA, rtrim(isnull(C.CONCOBROS, 0)) as CONCOBROS, rtrim(isnull(C.CONPAGOS, 0)) as CONPAGOS, " & _
                        "rtrim(isnull(C.CONBANCOS, 0)) as CONBANCOS, rtrim(isnull(C.CONDEVO, 0)) as CONDEVO, rtrim(isnull(C.CONTRANSFER, 0)) as CONTRANSFER," & _
                        " rtrim(isnull(C.CONAJUSTE, 0)) as CONAJUSTE, rtrim(isnull(C.CONTARJE, 0)) as CONTARJE, rtrim(isnull(C.CONNDEBITO, 0)) as CONNDEBITO, " & _
                        "rtrim(isnull(C.CONNCREDITO, 0)) AS CONNCREDITO, rtrim(isnull(C.CONRETENPRO, 0)) AS CONRETENPRO, rtrim(isnull(C.CONRETENCLI, 0)) AS CONRETENCLI, " & _
                        " rtrim(isnull((SELECT RTRIM(PLA.CODPLANCUENTA) AS CodCuenta1 FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMPAGO = PLA.CODPLANCUENTA), 0)) " & _
                        " AS CUEDIFCAMPAGO,  " & _
                        " rtrim(isnull((SELECT RTRIM(PLA.NUMPLANCUENTA) AS Cuenta1 FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMPAGO = PLA.CODPLANCUENTA), 0)) " & _
                        " AS NUMDIFCAMPAGO, " & _
                        " rtrim(isnull((SELECT RTRIM(PLA.DESPLANCUENTA) AS Descripcion FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMPAGO = PLA.CODPLANCUENTA), ' ')) " & _
                        " AS DesDIFCAMPAGO, " & _
                        " rtrim(isnull((SELECT RTRIM(PLA.CODPLANCUENTA) AS Cuenta3 FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMCOBRO = PLA.CODPLANCUENTA), 0)) AS CUEDIFCAMCOBRO, " & _
                        "rtrim(isnull((SELECT RTRIM(PLA.NUMPLANCUENTA) AS Cuenta3 FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMCOBRO = PLA.CODPLANCUENTA), 0)) AS NUMDIFCAMCOBRO, " & _
                        "rtrim(isnull((SELECT RTRIM(PLA.DESPLANCUENTA) AS Descripcion FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMCOBRO = PLA.CODPLANCUENTA), ' ')) " & _
                        " AS DesDIFCAMCOBRO  " & _
                        " FROM CONFIGURACION C WHERE C.CODEMPRESA = " & codigo_empresa & ""
            da = New SqlDataAdapter(sql, cnn)
            ds = New DataSet
            ' Fill runs the query on the open connection, and the following Close runs only when
            ' Fill succeeds.
            da.Fill(ds)
            cnn.Close()
            Return ds
        Catch ex As Exception
            MsgBox(ex.ToString)

        End Try

    End Function

    ''' <summary>
    ''' Runs the same column list as DsRecorrerDescripcion, plus FORMATOCUENTA from the company's
    ''' CONPARAMETRO row, which is empty text when there is none. It returns an open SqlDataReader
    ''' on cnn. The company code is joined into the text twice.
    ''' </summary>
    Function BuscarConfiguracion(ByVal Codigo_Empresa As Long) As SqlDataReader
        ' The shared ser field is replaced by a fresh instance before opening, and Insertar and
        ' the other methods use this new instance on later calls.
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT C.CODCONFIGURACION, ISNULL(C.CODEMPRESA, 0) AS CODEMPRESA, rtrim(isnull(C.CANDECIMALESIMPORTE,0)) as CANDECIMALESIMPORTE ," & _
                        " isnull(C.CANDECIMALESCANTIDAD, 0) as CANDECIMALESCANTIDAD, " & _
                        " rtrim(isnull(C.PRODUCTO1, ' ')) as PRODUCTO1, rtrim(isnull(C.PRODUCTO2, ' ')) as PRODUCTO2, rtrim(isnull(C.PRODUCTO3, ' ')) as PRODUCTO3, " & _
                        "rtrim(isnull(C.PRODUCTO4, ' ')) as PRODUCTO4, rtrim(isnull(C.PRODUCTO5, ' ')) as PRODUCTO5, " & _
                        "rtrim(isnull((SELECT RTRIM(M.NUMMONEDA) AS MONEDA11 FROM MONEDA M WHERE C.MONEDA1 = M.CODMONEDA), ' ')) AS MONEDA1, " & _
                        " rtrim(isnull((SELECT RTRIM(M.NUMMONEDA) AS MONEDA11 FROM MONEDA M WHERE C.MONEDA1 = M.CODMONEDA), ' ')) AS MONEDA1, " & _
                        " rtrim(isnull((SELECT RTRIM(M.NUMMONEDA) AS MONEDA12 FROM MONEDA M WHERE C.MONEDA2 = M.CODMONEDA), ' ')) AS MONEDA2, " & _
                        " rtrim(isnull(C.CALCIVA, 0)) as CALCIVA, rtrim(isnull(C. CALCDESC, 0)) as CALCDESC, rtrim(isnull(C.PORCENDESC, 0 )) as PORCENDESC,  " & _
                        " rtrim(isnull(C.COSTOPP, 0)) as COSTOPP, rtrim(isnull(C.COSTOUC, 0)) as COSTOUC, rtrim(isnull(C.COLOR1, ' ')) as COLOR1, " & _
                        " rtrim(isnull(C.COLOR2, ' ')) as COLOR2, rtrim(isnull(C.COLOR3, ' ')) as COLOR3, rtrim(isnull(C.COLOR4, ' ')) as COLOR4, " & _
                        " rtrim(isnull(C.COLOR5, ' ')) as COLOR5, rtrim(isnull(C.COLOR6, ' ')) as COLOR6, rtrim(isnull(C.COLOR7, ' ')) as COLOR7, rtrim(isnull(C.COLOR8, ' ')) as COLOR8, rtrim(isnull(C.COLOR9, ' ')) as COLOR9, rtrim(isnull(C.COLOR10, ' ')) as COLOR10,  " & _
                        "rtrim(isnull(C.TAMANO1, 8)) as TAMANO1, rtrim(isnull(C.TAMANO2, 8)) as TAMANO2, rtrim(isnull(C.TAMANO3, 8)) as TAMANO3, rtrim(isnull(C.TAMANO4, 8)) as TAMANO4, rtrim(isnull(C.TAMANO5, 8)) as TAMANO5, rtrim(isnull(C.TAMANO6, 8)) as TAMANO6, rtrim(C.FORMATOFECHA) as FORMATOFECHA, " & _
                        "rtrim(isnull(C.CONCOMPRAS, 0)) as CONCOMPRAS, rtrim(isnull(C.CONVENTAS, 0)) as CONVENTAS, " & _
                        " rtrim(isnull(C.CONCAJA, 0)) as CONCAJA, rtrim(isnull(C.CONCOBROS, 0)) as CONCOBROS, rtrim(isnull(C.CONPAGOS, 0)) as CONPAGOS, " & _
                        "rtrim(isnull(C.CONBANCOS, 0)) as CONBANCOS, rtrim(isnull(C.CONDEVO, 0)) as CONDEVO, rtrim(isnull(C.CONTRANSFER, 0)) as CONTRANSFER," & _
                        " rtrim(isnull(C.CONAJUSTE, 0)) as CONAJUSTE, rtrim(isnull(C.CONTARJE, 0)) as CONTARJE, rtrim(isnull(C.CONNDEBITO, 0)) as CONNDEBITO, " & _
                        "rtrim(isnull(C.CONNCREDITO, 0)) AS CONNCREDITO, rtrim(isnull(C.CONRETENPRO, 0)) AS CONRETENPRO, rtrim(isnull(C.CONRETENCLI, 0)) AS CONRETENCLI, " & _
                        " rtrim(isnull((SELECT RTRIM(PLA.CODPLANCUENTA) AS CodCuenta1 FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMPAGO = PLA.CODPLANCUENTA), 0)) " & _
                        " AS CUEDIFCAMPAGO,  " & _
                        " rtrim(isnull((SELECT RTRIM(PLA.NUMPLANCUENTA) AS Cuenta1 FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMPAGO = PLA.CODPLANCUENTA), 0)) " & _
                        " AS NUMDIFCAMPAGO, " & _
                        " rtrim(isnull((SELECT RTRIM(PLA.DESPLANCUENTA) AS Descripcion FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMPAGO = PLA.CODPLANCUENTA), ' ')) " & _
                        " AS DesDIFCAMPAGO, " & _
                        " rtrim(isnull((SELECT RTRIM(PLA.CODPLANCUENTA) AS Cuenta3 FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMCOBRO = PLA.CODPLANCUENTA), 0)) AS CUEDIFCAMCOBRO, " & _
                        "rtrim(isnull((SELECT RTRIM(PLA.NUMPLANCUENTA) AS Cuenta3 FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMCOBRO = PLA.CODPLANCUENTA), 0)) AS NUMDIFCAMCOBRO, " & _
                        "rtrim(isnull((SELECT RTRIM(PLA.DESPLANCUENTA) AS Descripcion FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMCOBRO = PLA.CODPLANCUENTA), ' ')) " & _
                        " AS DesDIFCAMCOBRO,  " & _
                        " rtrim(ISNULL((SELECT FORMATOCUENTA FROM CONPARAMETRO WHERE CODEMPRESA = " & Codigo_Empresa & "),'')) AS FORMATOCUENTA" & _
                        " FROM CONFIGURACION C WHERE C.CODEMPRESA = " & Codigo_Empresa & ""
        ' The Catch is empty, so any error from building or running the command ends the function
        ' without a Return, and the caller gets Nothing instead of a reader.
        Try
            cmd = New SqlCommand(sql, cnn)
            ' ExecuteReader uses the default command behaviour, so closing the returned reader
            ' does not close cnn. The connection stays open until something closes it.
            dr = cmd.ExecuteReader()
            Return dr
        Catch
        Finally
        End Try

    End Function
    ''' <summary>
    ''' Reads the company's VENTASCONFIG row as an open SqlDataReader, with each listed NULL read as
    ''' 0. Callers must use the aliases: the CLIENTE column comes back as CLIENTES and CARGAEXPRES
    ''' as CARGA.
    ''' </summary>
    Function BuscarConfiguracionStock(ByVal Codigo_Empresa As Long) As SqlDataReader
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        ' The company code is joined into the WHERE clause as a Long.
        sql = "SELECT V.CODCONFIG, V.CODEMPRESA, ISNULL(V.VENCIMIENTOFACTURA, 0) AS VENCIMIENTOFACTURA, " & _
                " ISNULL(V.PORCIENTODESCUENTO, 0) AS PORCIENTODESCUENTO, " & _
                " ISNULL(V.CONTROLLIMITE, 0) AS CONTROLLIMITE, " & _
                " ISNULL(V.MODIFICAPRECIO, 0) AS MODIFICAPRECIO, " & _
                " ISNULL(V.STOCKNEGATIVO, 0) AS STOCKNEGATIVO, " & _
                " ISNULL(V.ESN,0) AS ESN, ISNULL(V.CLIENTE, 0) AS CLIENTES, ISNULL(V.CARGAEXPRES,0) AS CARGA, ISNULL(V.MANOOBRA,0) AS MANOOBRA, ISNULL(V.RANGOCOMPROBANTE,0) AS RANGOCOMPROBANTE, ISNULL(V.RANGOTICKET,0) AS RANGOTICKET" & _
                " FROM VENTASCONFIG V WHERE V.CODEMPRESA = " & Codigo_Empresa & ""
        ' Opening and building the text happen before the Try, so only errors from creating or
        ' running the command reach the Catch.
        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader()
            ' The reader is returned still open on cnn, and closing it does not close the
            ' connection.
            Return dr
        Catch ex As Exception
            ' After the message box, the function reaches End Function and returns Nothing, so
            ' callers must check for Nothing before calling Read.
            MsgBox(ex.ToString)
        Finally
        End Try
    End Function


End Class
