Imports System.Data.SqlClient
Imports BD.Funciones
Imports System.Math


Partial Public Class Informes

#Region "Atributos"

#End Region

    ''' <summary>
    ''' Lists expeditions for a report, putting each one in a Detalle row with its amount under cash
    ''' (Numero2) or credit (Numero3). One Cabecera row repeats the filter values given by the
    ''' caller. condiciones is pasted as raw SQL after the base WHERE, so it must be empty or start
    ''' with AND. Amounts already in codMoneda are copied as they are; other currencies are
    ''' converted through cotizacion.
    ''' </summary>
    Public Function infControlExpedicion(ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal codMoneda As Int64, _
                                      ByVal moneda As String, ByVal cotizacion As String, ByVal canDecimales As Integer, ByVal condiciones As String, ByVal resumen As Integer, ByVal caja As String, _
                                      ByVal desdeTurno As String, ByVal hastaTurno As String, ByVal numapertura As String, ByVal desdecliente As String, ByVal hastacliente As String) As DataSet


        ' ds is a shared field. Clearing it drops the rows of the previous report before ReadXml
        ' and the new rows are added.
        ds.Clear()
        sql = ""


        ' IMPORTE is exempt plus taxed plus VAT minus discount. IMPORTEINFORME multiplies it by
        ' the expedition's own COTIZACION1, and the loop later divides that by cotizacion. A
        ' MODALIDADPAGO other than 0 or 1 yields NULL. The CAJAAPERTURA and VENTASEXPEDICION joins
        ' add no columns; they only make the CA and VE aliases available to condiciones. The WHERE
        ' repeats the branch join, so condiciones always follows an existing predicate.
        sql = sql & "SELECT V.NROTICKET AS NROTICKET,RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS SUCURSAL, " & vbCrLf & _
                    "CONVERT(VARCHAR(10), V.FECHAEXPEDICION, 103) AS FECHA, " & vbCrLf & _
                    "RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, V.NUMEXPEDICION AS NUMERO, " & vbCrLf & _
                    "RTRIM(CL.APELLIDO ) + ' ' + RTRIM(CL.NOMBRE) AS OBSERVACION, " & vbCrLf & _
                    "CASE V.MODALIDADPAGO " & vbCrLf & _
                    "WHEN 0 THEN 'CONTADO' " & vbCrLf & _
                    "WHEN 1 THEN 'CREDITO' " & vbCrLf & _
                    "END AS MODALIDADPAGO, " & vbCrLf & _
                    "V.CODMONEDA, " & vbCrLf & _
                    "(V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) AS IMPORTE, " & vbCrLf & _
                    "((V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) * V.COTIZACION1) AS IMPORTEINFORME, " & vbCrLf & _
                    "RTRIM(U.DESUSUARIO) AS DESUSUARIO " & vbCrLf & _
                    "FROM EXPEDICION V " & vbCrLf & _
                    "INNER JOIN SUCURSAL S ON S.CODSUCURSAL = V.CODSUCURSAL " & vbCrLf & _
                    "INNER JOIN CLIENTES CL ON V.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                    "INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
                    "INNER JOIN USUARIO U ON U.CODUSUARIO = V.CODUSUARIO AND U.CODEMPRESA = V.CODEMPRESA " & vbCrLf & _
                    "INNER JOIN CAJA C ON C.NUMCAJA = V.NUMCAJA " & vbCrLf & _
                    "INNER JOIN TURNO TU ON TU.CODTURNO = V.CODTURNO " & vbCrLf & _
                    "LEFT OUTER JOIN CAJAAPERTURA CA ON CA.NUMAPERTURA= V.NUMAPERTURA " & vbCrLf & _
                    "LEFT OUTER JOIN VENTASEXPEDICION VE ON VE.CODEXPEDICION = V.CODEXPEDICION " & vbCrLf & _
                    "WHERE V.CODSUCURSAL = S.CODSUCURSAL " & condiciones & " " & vbCrLf & _
                    "ORDER BY NUMSUCURSAL, CAST(V.fechaexpedicion AS DATETIME), DESUSUARIO, NUMEXPEDICION "


        Try
            ' This call must leave Detalle and Cabecera tables in ds. Every NewRow below depends
            ' on them.
            ds.ReadXml(direccion)
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader()
            While dr.Read
                row = ds.Tables("Detalle").NewRow()
                row("Campo1") = dr("NUMSUCURSAL")
                row("Campo2") = dr("SUCURSAL")
                row("Campo3") = dr("FECHA")
                row("Campo4") = dr("OBSERVACION")
                ' Str puts a leading space before non-negative numbers, so number 123 gives the
                ' comprobante code, a dash, then " 123".
                row("Campo5") = dr("NUMCOMPROBANTE") + "-" + Str(dr("NUMERO"))
                row("Campo7") = dr("NROTICKET")
                ' Rows that are not CONTADO fill Numero3 and set Numero2 to 0. This keeps each
                ' amount in exactly one of the two columns, so column totals separate cash from
                ' credit.
                If dr("MODALIDADPAGO") = "CONTADO" Then
                    ' When the expedition is already in the requested currency, its original
                    ' amount is used. This avoids a round trip through the exchange rate.
                    If codMoneda = dr("CODMONEDA") Then
                        row("Numero2") = dr("IMPORTE")
                    Else
                        ' For example, IMPORTEINFORME 700000 with cotizacion "7000" and
                        ' canDecimales 2 gives 100.00. Math.Round rounds midpoint values to the
                        ' even digit by default.
                        row("Numero2") = Round(dr("IMPORTEINFORME") / cotizacion, canDecimales)
                    End If
                    row("Numero3") = 0
                Else
                    row("Numero2") = 0
                    If codMoneda = dr("CODMONEDA") Then
                        row("Numero3") = dr("IMPORTE")
                    Else
                        row("Numero3") = Round(dr("IMPORTEINFORME") / cotizacion, canDecimales)
                    End If
                End If

                row("Campo6") = dr("DESUSUARIO")

                ds.Tables("Detalle").Rows.Add(row)
            End While
            '----------------------INFORMACION DE CABECERA-------------------
            row = ds.Tables("Cabecera").NewRow()
            row("Campo1") = Me.empDescripcion
            row("Campo2") = desdeSucursal
            row("Campo3") = hastaSucursal
            row("Campo4") = desdeFecha
            row("Campo5") = hastaFecha
            row("Campo6") = moneda
            row("Numero2") = cotizacion
            row("Numero3") = resumen
            row("Campo7") = caja
            row("Campo8") = desdeTurno
            row("Campo9") = hastaTurno
            row("Campo10") = numapertura
            row("Campo11") = desdecliente
            row("Campo12") = hastacliente
            ds.Tables("Cabecera").Rows.Add(row)
            '-----------------------------------------------------------------
        Catch ex As Exception
            ' The error is only shown to the user. ds is still returned, possibly with some
            ' Detalle rows and no header.
            MsgBox(ex.ToString)
        Finally
            ' The connection is closed on every path, including after an exception.
            ser.Cerrar(sqlc)
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Builds a stock verification report from a table the caller supplies, with no database query.
    ''' detDetalle rows, sorted by description, become Detalle rows, and the remaining parameters
    ''' fill the single Cabecera row. It uses a local DataSet, so the shared ds field is left
    ''' untouched.
    ''' </summary>
    Public Function infConsultaVerificacionStock(ByVal Direccion As String, ByVal EmpCodigo As Int64, ByVal EmpDescripcion As String, ByVal SucCodigo As Int64, ByVal SucDescripcion As String,
                                           ByVal NumeroCaja As String, ByVal DesTurno As String, ByVal NumApertura As String, ByVal Fecha As String, ByVal detDetalle As DataTable) As DataSet

        Dim ds As DataSet = New DataSet()
        ' This runs outside the Try, so a bad Direccion path or file throws straight to the
        ' caller.
        ds.ReadXml(Direccion)

        Dim row As DataRow
        Dim i As Integer
        Dim ZS As Int64
        Dim cantidadFilas As Int64
        Dim ZG As String
        Dim ZH As Integer
        Dim ZB As Integer
        Dim ZF As Integer
        Dim Subtotal As Decimal

        Try

            ZS = 0
            cantidadFilas = 0
            ZG = " "
            ZH = 0
            ZB = 0
            ZF = 0
            Subtotal = 0

            ' The sort is applied to the caller's DefaultView, so it stays set on detDetalle after
            ' the call. The loop reads through the view, so the rows come out in description
            ' order.
            detDetalle.DefaultView.Sort = "Descripcion"

            For i = 0 To detDetalle.DefaultView.Count - 1

                row = ds.Tables("Detalle").NewRow()

                ' detDetalle must have codigo, descripcion, cantidad_afacturar, precio and
                ' total_importe columns. If one is missing, the Catch below runs and only the rows
                ' added before it remain.
                row("Campo1") = detDetalle.DefaultView.Item(i).Item("codigo")
                row("Campo2") = detDetalle.DefaultView.Item(i).Item("descripcion")
                row("Numero1") = detDetalle.DefaultView.Item(i).Item("cantidad_afacturar")
                row("Numero2") = detDetalle.DefaultView.Item(i).Item("precio")
                row("Numero3") = detDetalle.DefaultView.Item(i).Item("total_importe")

                ds.Tables("Detalle").Rows.Add(row)

                cantidadFilas = cantidadFilas + 1

            Next

            ' The header is added even when detDetalle is empty.
            row = ds.Tables("Cabecera").NewRow()

            row("Campo1") = EmpDescripcion
            row("Campo2") = SucDescripcion
            row("Campo3") = NumeroCaja
            row("Campo4") = DesTurno
            row("Campo5") = NumApertura
            row("Campo6") = Fecha

            ds.Tables("Cabecera").Rows.Add(row)

        Catch ex As Exception
            ' After an exception, ds is returned without its header row.
            MsgBox(ex.ToString)
        Finally

        End Try

        Return ds
    End Function

End Class
