''' <summary>
''' Amount text box: shows a number with the users' thousands separator and TxtMonedaDecimales
''' decimals (es-PY: 1.500 or 1.500,50).
''' </summary>
Public Class TxtMoneda
    Inherits TextBox

    ' The value last assigned to Text, kept with its type while the box shows it.
    Private valor As Object

    ''' <summary>Decimals shown by TextoSQL.</summary>
    Public Property TxtMonedaDecimales As Integer

    ''' <summary>
    ''' The text as Object: callers pass it to Math.Round, add it to numbers and call String
    ''' methods on it, resolved at run time. It gives back the value assigned with its type (a
    ''' Decimal from the database stays a Decimal, which Math.Round accepts and a String is not)
    ''' until TextoSQL, Clear or typing changes the text; then the text itself.
    ''' </summary>
    Public Shadows Property Text As Object
        Get
            If valor IsNot Nothing AndAlso CStr(valor) = MyBase.Text Then Return valor
            Return MyBase.Text
        End Get
        Set(ByVal value As Object)
            valor = If(IsDBNull(value), Nothing, value)
            MyBase.Text = CStr(valor)
        End Set
    End Property

    ''' <summary>
    ''' Shows texto, a number as read from the database, formatted as an amount: thousands
    ''' separator and TxtMonedaDecimales decimals. Text that is not a number is shown empty.
    ''' </summary>
    Public Sub TextoSQL(ByVal texto As String)
        valor = Nothing
        If IsNumeric(texto) Then
            MyBase.Text = CDec(texto).ToString("N" & TxtMonedaDecimales)
        Else
            MyBase.Text = ""
        End If
    End Sub
End Class
