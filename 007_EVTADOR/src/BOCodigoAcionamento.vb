Imports TeldeRex

''' <summary>
''' Maps each eCodigoAcionamento member to its translated text through ML.Valor,
''' with the key "eCodigoAcionamento_" followed by the member name.
''' </summary>
Public Class BOCodigoAcionamento

    ''' <summary>
    ''' A value outside the listed members returns an empty string rather than throwing.
    ''' </summary>
    Public Shared Function Valor2Texto(ByVal Valor As eCodigoAcionamento) As String
        Select Case Valor
            Case eCodigoAcionamento.Codigo1
                Return ML.Valor("eCodigoAcionamento_Codigo1")
            Case eCodigoAcionamento.Codigo2
                Return ML.Valor("eCodigoAcionamento_Codigo2")
            Case eCodigoAcionamento.Codigo3
                Return ML.Valor("eCodigoAcionamento_Codigo3")
            Case Else
                Return String.Empty
        End Select
    End Function

End Class
