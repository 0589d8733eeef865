' Converts the three eImagemVideo values to and from their localized labels looked up through
' ML.Valor, and fills a list control with those labels. Both conversions depend on the same three
' resource keys, so a label changed in the resources changes both directions together.
Imports SyleNia
Imports TeldeRex

Namespace SOSDaldaren
Public Class BOImagemVideo

    ''' <summary>
    ''' The list is late-bound and is cleared first, so calling this again does not duplicate items.
    ''' </summary>
    Public Shared Sub CarregaLista(ByRef oList As Object)
        oList.Items.Clear()
        oList.Items.Add(New ListItem(ML.Valor("eImagemVideo_Nenhum"), SAPHPBO.Enumeradores.eImagemVideo.Nenhum))
        oList.Items.Add(New ListItem(ML.Valor("eImagemVideo_Imagem"), SAPHPBO.Enumeradores.eImagemVideo.Imagem))
        oList.Items.Add(New ListItem(ML.Valor("eImagemVideo_ImagemVideo"), SAPHPBO.Enumeradores.eImagemVideo.ImagemVideo))
    End Sub

    Public Shared Function Valor2Texto(ByVal Valor As SAPHPBO.Enumeradores.eImagemVideo) As String
        Select Case Valor
            Case SAPHPBO.Enumeradores.eImagemVideo.Nenhum
                Return ML.Valor("eImagemVideo_Nenhum")
            Case SAPHPBO.Enumeradores.eImagemVideo.Imagem
                Return ML.Valor("eImagemVideo_Imagem")
            Case SAPHPBO.Enumeradores.eImagemVideo.ImagemVideo
                Return ML.Valor("eImagemVideo_ImagemVideo")
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Matching is against the labels in the current language. Text that matches none of them
    ''' leaves the function without a Return, so it yields the enum's default zero value.
    ''' </summary>
    Public Shared Function Texto2Valor(ByVal Valor As String) As SAPHPBO.Enumeradores.eImagemVideo
        Select Case Valor
            Case ML.Valor("eImagemVideo_Nenhum")
                Return SAPHPBO.Enumeradores.eImagemVideo.Nenhum
            Case ML.Valor("eImagemVideo_Imagem")
                Return SAPHPBO.Enumeradores.eImagemVideo.Imagem
            Case ML.Valor("eImagemVideo_ImagemVideo")
                Return SAPHPBO.Enumeradores.eImagemVideo.ImagemVideo
        End Select
    End Function

End Class
End Namespace
