Imports System.Data.SqlClient
Imports System.Data.DataSet
Imports System.Net.Sockets
Partial Public Class Informes


  ''' <summary>
  ''' Centers text within a width of longitud by left-padding it with spaces; longer text is
  ''' truncated, and text of exactly longitud characters comes back unchanged.
  ''' </summary>
  Public Function RecortaCaracteres(ByVal caracter As String, Optional ByVal longitud As Integer = 40) As String
        Dim longitudcaracter As Integer
        Dim longituddesp As Integer
        longitudcaracter = Len(caracter)
        If longitudcaracter > longitud Then
            ' Over-long text is cut to 42 characters whatever longitud is.
            caracter = caracter.Substring(0, Math.Min(40 + 2, longitudcaracter))
        Else
            If longitudcaracter < longitud Then
                ' Length 40, text 9: 15.5 + 9 = 24.5, which CInt rounds to 24.
                longituddesp = CInt((longitud - Len(caracter)) / 2 + Len(caracter))
                ' Only the left side is padded, so the result stays shorter than longitud whenever
                ' the text is shorter.
                caracter = caracter.PadLeft(longituddesp)
            End If
        End If
        Return caracter
    End Function


End Class
