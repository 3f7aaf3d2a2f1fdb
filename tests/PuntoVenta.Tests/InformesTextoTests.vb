''' <summary>
''' Checks two text helpers of the report class: a word centred in a given width, and a month's name
''' from its number.
''' </summary>
Public Class InformesTextoTests
    <Fact>
    Public Sub RecortaCaracteres_CentraElTexto()
        ' (15 - 7) / 2 = 4 leading spaces, and no padding after the word.
        Assert.Equal("    GRACIAS", New TalnoTec.Informes().RecortaCaracteres("GRACIAS", 15))
    End Sub

    <Fact>
    Public Sub Textomes_DaElNombreDelMes()
        Assert.Equal("Setiembre", New TalnoTec.Informes().textomes(9))
    End Sub
End Class
