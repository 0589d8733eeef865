Imports TeldeRex

Namespace SAPHGestao
    ''' <summary>
    ''' Maps each eOperacoesGestao member to its translated text through ML.Valor,
    ''' with the key "eOperacoesGestao_" followed by the member name.
    ''' </summary>
    Public Class BOSAPHGestaoOperacoes

        ''' <summary>
        ''' A value outside the listed members returns an empty string rather than throwing.
        ''' </summary>
        Public Shared Function Valor2Texto(ByVal Valor As eOperacoesGestao) As String
            Select Case Valor
                Case eOperacoesGestao.LoginSucesso
                    Return ML.Valor("eOperacoesGestao_LoginSucesso")
                Case eOperacoesGestao.LoginFalha
                    Return ML.Valor("eOperacoesGestao_LoginFalha")
                Case Else
                    Return String.Empty
            End Select
        End Function

    End Class
End Namespace
