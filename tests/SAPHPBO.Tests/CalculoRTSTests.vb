Imports Xunit

Public Class CalculoRTSTests

    <Fact>
    Public Sub CalculaRTS_PacienteNormal_DaEscoreMaximo()
        ' Revised Trauma Score: 0.9368, 0.7326 and 0.2908 times the coded Glasgow, respiratory
        ' rate and systolic pressure, each coded 4 at best, so 4 x 1.9602 = 7.8408, shown to two
        ' decimals as 7.84.
        Assert.Equal(7.84D, CalculoRTS.CalculaRTS(15, 20, 120))
    End Sub

    <Fact>
    Public Sub CalculaRTS_QualquerValorAusente_DaNothing()
        ' Any one missing measure makes the whole score Nothing.
        Assert.Null(CalculoRTS.CalculaRTS(Nothing, 20, 120))
        Assert.Null(CalculoRTS.CalculaRTS(15, Nothing, 120))
        Assert.Null(CalculoRTS.CalculaRTS(15, 20, Nothing))
    End Sub

    ''' <summary>Each row sits on one side of a band edge of one measure, the other two at their top band.</summary>
    <Theory>
    <InlineData(13, 20, 120, 7.84)>
    <InlineData(12, 20, 120, 6.9)>
    <InlineData(9, 20, 120, 6.9)>
    <InlineData(8, 20, 120, 5.97)>
    <InlineData(6, 20, 120, 5.97)>
    <InlineData(5, 20, 120, 5.03)>
    <InlineData(4, 20, 120, 5.03)>
    <InlineData(3, 20, 120, 4.09)>
    <InlineData(15, 30, 120, 7.55)>
    <InlineData(15, 29, 120, 7.84)>
    <InlineData(15, 10, 120, 7.84)>
    <InlineData(15, 9, 120, 7.26)>
    <InlineData(15, 6, 120, 7.26)>
    <InlineData(15, 5, 120, 6.97)>
    <InlineData(15, 1, 120, 6.97)>
    <InlineData(15, 0, 120, 6.68)>
    <InlineData(15, 20, 90, 7.84)>
    <InlineData(15, 20, 89, 7.11)>
    <InlineData(15, 20, 76, 7.11)>
    <InlineData(15, 20, 75, 6.38)>
    <InlineData(15, 20, 50, 6.38)>
    <InlineData(15, 20, 49, 5.64)>
    <InlineData(15, 20, 1, 5.64)>
    <InlineData(15, 20, 0, 4.91)>
    Public Sub CalculaRTS_FaixasDeCodificacao(glasgow As Integer, fr As Integer, pas As Integer, esperado As Double)
        ' CDec turns the Double test data into the Decimal returned; for row 12, 20, 120 Glasgow
        ' codes 3, giving 2.8104 + 2.9304 + 1.1632 = 6.904, asserted as 6.9.
        Assert.Equal(CDec(esperado), CalculoRTS.CalculaRTS(glasgow, fr, pas).Value)
    End Sub

End Class
