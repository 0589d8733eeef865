''' <summary>
''' Maps each listed eGPSSituacao member to the localized text found under its own "eGPSSituacao_"
''' key through TeldeRex.ML.Valor.
''' </summary>
Public Class BOGPSSituacao

    Public Shared Function Valor2Texto(ByVal Valor As eGPSSituacao) As String
        Select Case Valor
            Case eGPSSituacao.NãoAtualizado : Return TeldeRex.ML.Valor("eGPSSituacao_NãoAtualizado")
            Case eGPSSituacao.AtualizadoGPSUpdater : Return TeldeRex.ML.Valor("eGPSSituacao_AtualizadoGPSUpdater")
            Case eGPSSituacao.AtualizacaoGPSUpdaterInvalida : Return TeldeRex.ML.Valor("eGPSSituacao_AtualizacaoGPSUpdaterInvalida")
            Case eGPSSituacao.AtualizadoEquipeNoLocal : Return TeldeRex.ML.Valor("eGPSSituacao_AtualizadoEquipeNoLocal")
            Case eGPSSituacao.AtualizadoTrueTracker : Return TeldeRex.ML.Valor("eGPSSituacao_AtualizadoTrueTracker")
            Case eGPSSituacao.AtualizadoCadastro : Return TeldeRex.ML.Valor("eGPSSituacao_AtualizadoCadastro")
            Case eGPSSituacao.AtualizadoApp192 : Return TeldeRex.ML.Valor("eGPSSituacao_AtualizadoApp192")
            Case eGPSSituacao.AtualizadoSAPHGtLoc : Return TeldeRex.ML.Valor("eGPSSituacao_AtualizadoSAPHGtLoc")
            ' A value without a case returns an empty string, so callers get no text instead of an
            ' exception.
            Case Else : Return String.Empty
        End Select
    End Function

End Class
