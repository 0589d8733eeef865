Imports Xunit

Public Class BoletimTests

    <Fact>
    Public Sub NomeArquivo_JuntaCodigoENomeComHifen()
        Assert.Equal("5-x", Boletim.NomeArquivo(5, "x"))
        ' Code, hyphen, then the name exactly as given, spaces and accents kept.
        Assert.Equal("123-José da Silva", Boletim.NomeArquivo(123, "José da Silva"))
    End Sub

End Class
