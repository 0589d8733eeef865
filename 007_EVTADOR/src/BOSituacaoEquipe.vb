Imports TeldeRex

''' <summary>
''' Maps each eSituacaoEquipe member to its translated text through ML.Valor,
''' with the key "eSituacaoEquipe_" followed by the member name.
''' </summary>
Public Class BOSituacaoEquipe

    ''' <summary>
    ''' A value outside the listed members returns an empty string rather than throwing.
    ''' </summary>
    Public Shared Function Valor2Texto(ByVal Valor As eSituacaoEquipe) As String
        Select Case Valor
            Case eSituacaoEquipe.Operacional
                Return ML.Valor("eSituacaoEquipe_Operacional")
            Case eSituacaoEquipe.ForaDeAcao
                Return ML.Valor("eSituacaoEquipe_ForaDeAcao")
            Case eSituacaoEquipe.Inativa
                Return ML.Valor("eSituacaoEquipe_Inativa")
            Case eSituacaoEquipe.Regulador
                Return ML.Valor("eSituacaoEquipe_Regulador")
            Case Else
                Return String.Empty
        End Select
    End Function

End Class
