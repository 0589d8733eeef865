Imports Xunit

Public Class CodigoConfiguracoesTests

    <Fact>
    Public Sub Gerar_EscreveMinutoHoraDiaMesAnoEmBase36()
        ' The code depends only on the date and time passed in.
        Assert.Equal("WADQWDN", CodigoConfiguracoes.Gerar(New DateTime(2024, 3, 7, 9, 5, 0)))
    End Sub

    <Fact>
    Public Sub Validar_AceitaCincoMinutosParaCadaLado()
        Dim hora As New DateTime(2024, 3, 7, 9, 5, 0)
        Dim codigo As String = CodigoConfiguracoes.Gerar(hora)
        ' Five minutes either side still validate and six do not, and lower case is accepted.
        Assert.True(CodigoConfiguracoes.Validar(hora.AddMinutes(5), codigo))
        Assert.True(CodigoConfiguracoes.Validar(hora.AddMinutes(-5), codigo.ToLower))
        Assert.False(CodigoConfiguracoes.Validar(hora.AddMinutes(6), codigo))
        Assert.False(CodigoConfiguracoes.Validar(hora.AddMinutes(-6), codigo))
        ' Text that is not a code, and Nothing, both give False rather than throwing.
        Assert.False(CodigoConfiguracoes.Validar(hora, "!!"))
        Assert.False(CodigoConfiguracoes.Validar(hora, Nothing))
    End Sub

End Class
