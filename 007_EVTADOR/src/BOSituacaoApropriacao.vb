Imports TeldeRex

''' <summary>
''' Maps each eSituacaoApropriacao member to its translated text through ML.Valor,
''' with the key "eSituacaoApropriacao_" followed by the member name.
''' </summary>
Public Class BOSituacaoApropriacao

    ''' <summary>
    ''' A value outside the listed members returns an empty string rather than throwing.
    ''' </summary>
    Public Shared Function Valor2Texto(ByVal Valor As eSituacaoApropriacao) As String
        Select Case Valor
            Case eSituacaoApropriacao.Aberto
                Return ML.Valor("eSituacaoApropriacao_Aberto")
            Case eSituacaoApropriacao.Fechado
                Return ML.Valor("eSituacaoApropriacao_Fechado")
            Case eSituacaoApropriacao.Exportado
                Return ML.Valor("eSituacaoApropriacao_Exportado")
            Case Else
                Return String.Empty
        End Select
    End Function

End Class
