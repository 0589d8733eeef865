Imports SAPHPBO.Enumeradores.BoletimAPH

Public Class CalculoHearScore

    ''' <summary>
    ''' Maps each scored question to its accepted answer texts worth 2, 1 or 0 points.
    ''' CalcularHearScore loops over exactly these keys, so adding a question here also makes its
    ''' answer required and adds it to the total.
    ''' </summary>
    Private Shared ReadOnly Configuracoes As New Dictionary(Of eQuestoesEspeciais, List(Of ConfiguracaoPontuacao)) From {
        {eQuestoesEspeciais.HearScore_Historia, New List(Of ConfiguracaoPontuacao) From {
            New ConfiguracaoPontuacao("altamente suspeita", 2),
            New ConfiguracaoPontuacao("moderadamente suspeita", 1),
            New ConfiguracaoPontuacao("pouco/nada suspeita", 0)}},
        {eQuestoesEspeciais.HearScore_ECG, New List(Of ConfiguracaoPontuacao) From {
            New ConfiguracaoPontuacao("depressão significativa do segmento st", 2),
            New ConfiguracaoPontuacao("distúrbios de repolarização inespecíficos", 1),
            New ConfiguracaoPontuacao("pouco/nada suspeita", 0)}},
        {eQuestoesEspeciais.HearScore_Idade, New List(Of ConfiguracaoPontuacao) From {
            New ConfiguracaoPontuacao(">= 65 anos", 2),
            New ConfiguracaoPontuacao("45 anos e 64 anos", 1),
            New ConfiguracaoPontuacao("< 45 anos", 0)}},
        {eQuestoesEspeciais.HearScore_Risco, New List(Of ConfiguracaoPontuacao) From {
            New ConfiguracaoPontuacao(">= 3 fatores de risco ou história de doença aterosclerótica", 2),
            New ConfiguracaoPontuacao("1 ou 2 fatores de risco", 1),
            New ConfiguracaoPontuacao("nenhum fator de risco", 0)}}
    }

    ''' <summary>
    ''' Returns "total - level" only when every configured question has a recognised answer. A null
    ''' dictionary, any missing, blank or unmatched answer, or any exception gives an empty string.
    ''' For example, points 2, 1, 2 and 0 give "5 - Risco Moderado".
    ''' </summary>
    Public Shared Function CalcularHearScore(respostas As Dictionary(Of eQuestoesEspeciais, String)) As String
        Try
            If respostas Is Nothing Then Return String.Empty

            Dim hearScoreTotal As Integer = 0

            For Each questao In Configuracoes.Keys

                Dim valor = ObterValor(respostas, questao)

                ' One unanswered or unmatched question stops the whole score instead of counting
                ' as zero.
                If Not valor.HasValue Then Return String.Empty

                hearScoreTotal = hearScoreTotal + valor.Value

            Next

            Dim riscoTotal As String = ObterNivelRisco(hearScoreTotal)

            Return $"{hearScoreTotal} - {riscoTotal}"
        Catch ex As Exception
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Lowercases both the answer and each configured text before comparing, so case is ignored but
    ''' spaces and accents must match exactly. Returns Nothing when the key is absent, the answer is
    ''' blank or no text matches.
    ''' </summary>
    Private Shared Function ObterValor(respostas As Dictionary(Of eQuestoesEspeciais, String), questao As eQuestoesEspeciais) As Integer?
        Dim resposta As String = Nothing
        If (Not respostas.TryGetValue(questao, resposta)) OrElse String.IsNullOrWhiteSpace(resposta) Then Return Nothing

        Dim textoComparacao = resposta.ToLower

        If Not Configuracoes.ContainsKey(questao) Then
            Return Nothing
        End If

        For Each configuracao In Configuracoes(questao)
            If textoComparacao = configuracao.Texto.ToLower Then Return configuracao.Pontos
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' The bands are 0–3 low, 4–6 moderate and 7 or more high. With four questions of at most 2
    ''' points each, the total can only be 0 to 8.
    ''' </summary>
    Private Shared Function ObterNivelRisco(total As Integer) As String
        If total <= 3 Then Return "Risco Baixo"
        If total <= 6 Then Return "Risco Moderado"
        Return "Risco Alto"
    End Function

    ''' <summary>
    ''' Pairs one answer text with the points it contributes.
    ''' </summary>
    Private Class ConfiguracaoPontuacao
        Public Property Texto As String
        Public Property Pontos As Integer

        Public Sub New(texto As String, pontos As Integer)
            Me.Texto = texto
            Me.Pontos = pontos
        End Sub
    End Class

End Class
