Imports System.Data.SqlClient

Partial Public Class Cobranzas
    Dim sentfuncion As New Funcion.Funcion
    Dim sentfuncion2 As New Funcion.Cadenas
    Dim sql As String
    ' *** Objetos de conexion
    Dim cmd As SqlCommand
    Dim ds As DataSet
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Dim cnn As SqlConnection
    Dim myTrans As SqlTransaction
    Dim ser As New BD.ABD
    Dim strFecha As String
    ''' <summary>
    ''' The es-PY number format (decimal comma, no grouping when written plainly), kept apart from
    ''' this machine's regional settings.
    ''' </summary>
    Dim formato As New System.Globalization.CultureInfo("es-PY", False)
    Dim fecha As DateTime
    Dim b As DateTime
    Dim dtBilletes As New DataTable("BILLETES")
End Class
