Imports Xunit

Public Class CalculoRTSTests

    <Fact>
    Public Sub CalculaRTS_PacienteNormal_DaEscoreMaximo()
        Assert.Equal(7.84D, CalculoRTS.CalculaRTS(15, 20, 120))
    End Sub

End Class
