''' <summary>
''' Amount text box: shows a number with the users' thousands separator and TxtMonedaDecimales
''' decimals (es-PY: 1.500 or 1.500,50).
''' </summary>
Public Class TxtMoneda
    Inherits TextBox

    ''' <summary>Decimals shown by TextoSQL.</summary>
    Public Property TxtMonedaDecimales As Integer

    ''' <summary>
    ''' The text as Object, so callers can assign any value and pass it to Math.Round, add it to a
    ''' number or call String methods on it (resolved at run time).
    ''' </summary>
    Public Shadows Property Text As Object
        Get
            Return MyBase.Text
        End Get
        Set(ByVal value As Object)
            If value Is Nothing OrElse IsDBNull(value) Then
                MyBase.Text = ""
            Else
                MyBase.Text = CStr(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shows texto, a number as read from the database, formatted as an amount: thousands
    ''' separator and TxtMonedaDecimales decimals. Text that is not a number is shown empty.
    ''' </summary>
    Public Sub TextoSQL(ByVal texto As String)
        If IsNumeric(texto) Then
            MyBase.Text = CDec(texto).ToString("N" & TxtMonedaDecimales)
        Else
            MyBase.Text = ""
        End If
    End Sub
End Class
