Imports TeldeRex

Namespace Checklist
    ''' <summary>
    ''' Maps each eChecklistTipoPermissao member to its translated text through ML.Valor,
    ''' with the key "eChecklistTipoPermissao_" followed by the member name.
    ''' </summary>
    Public Class BOChecklistTipoPermissao

        ''' <summary>
        ''' A value outside the listed members returns an empty string rather than throwing.
        ''' </summary>
        Public Shared Function Valor2Texto(ByVal Valor As eChecklistTipoPermissao) As String
            Select Case Valor
                Case eChecklistTipoPermissao.Visualizar
                    Return ML.Valor("eChecklistTipoPermissao_Visualizar")
                Case eChecklistTipoPermissao.Responder
                    Return ML.Valor("eChecklistTipoPermissao_Responder")
                Case eChecklistTipoPermissao.Solucionar
                    Return ML.Valor("eChecklistTipoPermissao_Solucionar")
                Case eChecklistTipoPermissao.Integrante
                    Return ML.Valor("eChecklistTipoPermissao_Integrante")
                Case Else
                    Return String.Empty
            End Select
        End Function

    End Class
End Namespace
