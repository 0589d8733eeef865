Imports TeldeRex

''' <summary>
''' Maps each eTipoDecisao member to its translated text through ML.Valor,
''' with the key "eTipoDecisao_" followed by the member name.
''' </summary>
Public Class BOTipoDecisao

    ''' <summary>
    ''' A value outside the listed members returns an empty string rather than throwing.
    ''' </summary>
    Public Shared Function Valor2Texto(ByVal Valor As eTipoDecisao) As String
        Select Case Valor
            Case eTipoDecisao.Nenhuma
                Return ML.Valor("eTipoDecisao_Nenhuma")
            Case eTipoDecisao.Primeira
                Return ML.Valor("eTipoDecisao_Primeira")
            Case eTipoDecisao.Segunda
                Return ML.Valor("eTipoDecisao_Segunda")
            Case Else
                Return String.Empty
        End Select
    End Function

End Class
