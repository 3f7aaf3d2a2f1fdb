''' <summary>
''' Sale ticket for a roll printer about 40 characters wide. Lines are collected by part and
''' printed in order: header, sub-header, items, totals, footer, in a monospaced font.
''' </summary>
Public Class Ticket
    Private Const Ancho As Integer = 40

    Private ReadOnly cabecera As New List(Of String)
    Private ReadOnly subCabecera As New List(Of String)
    Private ReadOnly items As New List(Of String)
    Private ReadOnly totales As New List(Of String)
    Private ReadOnly pie As New List(Of String)

    ' Lines being printed and the next one to print (for several pages).
    Private lineas As List(Of String)
    Private siguiente As Integer
    Private fuente As Font

    Public Sub AddHeaderLine(ByVal linea As String)
        cabecera.Add(linea)
    End Sub

    Public Sub AddSubHeaderLine(ByVal linea As String)
        subCabecera.Add(linea)
    End Sub

    ''' <summary>Quantity and description on the left, amount right-aligned.</summary>
    Public Sub AddItem(ByVal cantidad As String, ByVal descripcion As String, ByVal importe As String)
        Dim izquierda As String = cantidad
        If descripcion <> "" Then izquierda &= " " & descripcion
        items.Add(Alinear(izquierda, importe))
    End Sub

    ''' <summary>Name on the left, amount right-aligned.</summary>
    Public Sub AddTotal(ByVal nombre As String, ByVal importe As String)
        totales.Add(Alinear(nombre, importe))
    End Sub

    Public Sub AddFooterLine(ByVal linea As String)
        pie.Add(linea)
    End Sub

    ''' <summary>True when a printer of that name is installed.</summary>
    Public Function PrinterExists(ByVal impresora As String) As Boolean
        For Each nombre As String In PrinterSettings.InstalledPrinters
            If String.Equals(nombre, impresora, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>Prints the ticket on the named printer, on several pages if it does not fit one.</summary>
    Public Sub PrintTicket(ByVal impresora As String)
        lineas = New List(Of String)
        lineas.AddRange(cabecera)
        lineas.AddRange(subCabecera)
        lineas.AddRange(items)
        lineas.AddRange(totales)
        lineas.AddRange(pie)
        siguiente = 0

        Using documento As New PrintDocument, letra As New Font(FontFamily.GenericMonospace, 8)
            fuente = letra
            documento.PrinterSettings.PrinterName = impresora
            documento.DefaultPageSettings.Margins = New Margins(10, 10, 10, 10)
            documento.PrintController = New StandardPrintController
            AddHandler documento.PrintPage, AddressOf ImprimirPagina
            documento.Print()
        End Using
    End Sub

    Private Sub ImprimirPagina(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        ' Drawn in points (MarginBounds is in hundredths of an inch): Mono places text drawn in
        ' the default unit as if it were points, and would lose the lines below the page.
        e.Graphics.PageUnit = GraphicsUnit.Point
        Dim x As Single = e.MarginBounds.Left * 0.72F
        Dim y As Single = e.MarginBounds.Top * 0.72F
        Dim abajo As Single = e.MarginBounds.Bottom * 0.72F
        Dim alto As Single = fuente.GetHeight(e.Graphics)
        Dim primera As Integer = siguiente
        Do While siguiente < lineas.Count
            If y + alto > abajo AndAlso siguiente > primera Then
                e.HasMorePages = True
                Return
            End If
            e.Graphics.DrawString(lineas(siguiente), fuente, Brushes.Black, x, y)
            y += alto
            siguiente += 1
        Loop
        e.HasMorePages = False
    End Sub

    ' Left text, then the amount ending at column Ancho (at least one space between them).
    Private Shared Function Alinear(ByVal izquierda As String, ByVal importe As String) As String
        If importe = "" Then Return izquierda
        Return izquierda.PadRight(Math.Max(Ancho - importe.Length, izquierda.Length + 1)) & importe
    End Function
End Class
