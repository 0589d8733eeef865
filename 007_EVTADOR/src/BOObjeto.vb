Imports TeldeRex

''' <summary>
''' Maps each eObjeto member to its translated text through ML.Valor,
''' with the key "eObjeto_" followed by the member name.
''' </summary>
Public Class BOObjeto

    ''' <summary>
    ''' A value outside the listed members returns an empty string rather than throwing.
    ''' </summary>
    Public Shared Function Valor2Texto(ByVal Valor As eObjeto) As String
        Select Case Valor
            Case eObjeto.Indefinido
                Return ML.Valor("eObjeto_Indefinido")
            Case eObjeto.Apropriacao
                Return ML.Valor("eObjeto_Apropriacao")
            Case eObjeto.ApropriacaoConta
                Return ML.Valor("eObjeto_ApropriacaoConta")
            Case eObjeto.ApropriacaoContaItem
                Return ML.Valor("eObjeto_ApropriacaoContaItem")
            Case Else
                Return String.Empty
        End Select
    End Function

End Class
