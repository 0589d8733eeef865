Imports SAPHPBO.Enumeradores.BoletimAPH
Imports Xunit

Public Class CalculoHearScoreTests

    ''' <summary>
    ''' Builds the four answers keyed by question; tests remove or alter entries to cover gaps.
    ''' </summary>
    Private Shared Function Respostas(historia As String, ecg As String, idade As String, risco As String) As Dictionary(Of eQuestoesEspeciais, String)
        Return New Dictionary(Of eQuestoesEspeciais, String) From {
            {eQuestoesEspeciais.HearScore_Historia, historia},
            {eQuestoesEspeciais.HearScore_ECG, ecg},
            {eQuestoesEspeciais.HearScore_Idade, idade},
            {eQuestoesEspeciais.HearScore_Risco, risco}}
    End Function

    <Fact>
    Public Sub CalcularHearScore_SomaOsPontosEDaAFaixaDeRisco()
        ' Points per answer here are 0 to 2: 2+1+2+1 gives 6; the rows place 3 in low, 4 and 6 in
        ' moderate, 7 in high risk.
        Assert.Equal("6 - Risco Moderado", CalculoHearScore.CalcularHearScore(Respostas("Altamente suspeita", "Distúrbios de repolarização inespecíficos", ">= 65 anos", "1 ou 2 fatores de risco")))
        Assert.Equal("3 - Risco Baixo", CalculoHearScore.CalcularHearScore(Respostas("moderadamente suspeita", "pouco/nada suspeita", "45 anos e 64 anos", "1 ou 2 fatores de risco")))
        Assert.Equal("4 - Risco Moderado", CalculoHearScore.CalcularHearScore(Respostas("altamente suspeita", "pouco/nada suspeita", "< 45 anos", ">= 3 fatores de risco ou história de doença aterosclerótica")))
        ' Capitals and mixed case score the same as lower case: 2+2+2+1 gives 7.
        Assert.Equal("7 - Risco Alto", CalculoHearScore.CalcularHearScore(Respostas("ALTAMENTE SUSPEITA", "DEPRESSÃO SIGNIFICATIVA DO SEGMENTO ST", ">= 65 anos", "1 ou 2 fatores de risco")))
        ' All four lowest answers give 0, which is still a valid score with its band.
        Assert.Equal("0 - Risco Baixo", CalculoHearScore.CalcularHearScore(Respostas("pouco/nada suspeita", "pouco/nada suspeita", "< 45 anos", "nenhum fator de risco")))
    End Sub

    <Fact>
    Public Sub CalcularHearScore_RespostaAusenteVaziaOuDesconhecida_DaTextoVazio()
        Dim semRisco = Respostas("altamente suspeita", "pouco/nada suspeita", "< 45 anos", "x")
        semRisco.Remove(eQuestoesEspeciais.HearScore_Risco)
        ' With the risk answer missing the result is empty, not a partial sum.
        Assert.Equal("", CalculoHearScore.CalcularHearScore(semRisco))
        ' A blank answer and an age text outside the known options both give an empty result, as
        ' does a null dictionary.
        Assert.Equal("", CalculoHearScore.CalcularHearScore(Respostas("altamente suspeita", " ", "< 45 anos", "nenhum fator de risco")))
        Assert.Equal("", CalculoHearScore.CalcularHearScore(Respostas("altamente suspeita", "pouco/nada suspeita", "menos de 45 anos", "nenhum fator de risco")))
        Assert.Equal("", CalculoHearScore.CalcularHearScore(Nothing))
    End Sub

End Class
