' Maps each eDecisoes member to a localized label from ML.Valor, maps labels back to members, and
' fills a list control with label/value pairs. CarregaLista, Valor2Texto and Texto2Valor use the
' same resource key for each member. A list item's text, the text returned for a value and the
' text accepted back therefore agree only while the keys in the three methods stay aligned. Adding
' a member to eDecisoes means adding a line in all three places.
Imports SAPHPBO
Imports SAPHPBO.Enumeradores
Imports TeldeRex
Imports SyleNia
Public Class BODecisoes


#Region "Static Methods"
    ''' <summary>
    ''' oList is late-bound, so any object whose Items collection offers Clear and an Add taking a
    ''' ListItem will work. The list is emptied first so that repeated calls do not duplicate
    ''' entries. Items appear in the order of the Add calls below.
    ''' </summary>
    Public Shared Sub CarregaLista(ByRef oList As Object)
        oList.Items.Clear()

        ' CStr on an enum yields its underlying number as text, so each item's value is the
        ' numeric code and its text is the localized label.
        oList.Items.Add(New ListItem(ML.Valor("eDecisoes_IntervencaoNecessáriaEPossivel"), CStr(eDecisoes.IntervencaoNecessariaEPossivel)))
        oList.Items.Add(New ListItem(ML.Valor("eDecisoes_IntervencaoNecessariaESemMeios"), CStr(eDecisoes.IntervencaoNecessariaESemMeios)))
        oList.Items.Add(New ListItem(ML.Valor("eDecisoes_IntervencaoNaoPertinente"), CStr(eDecisoes.IntervencaoNaoPertinente)))
        oList.Items.Add(New ListItem(ML.Valor("eDecisoes_SemDadosParaDecidir"), CStr(eDecisoes.SemDadosParaDecidir)))
        oList.Items.Add(New ListItem(ML.Valor("eDecisoes_NaoAtribuida"), CStr(eDecisoes.NaoAtribuida)))
        oList.Items.Add(New ListItem(ML.Valor("eDecisoes_RemocaoNecessariaEPossivel"), CStr(eDecisoes.RemocaoNecessariaEPossivel)))
        oList.Items.Add(New ListItem(ML.Valor("eDecisoes_RemocaoNaoNecessaria"), CStr(eDecisoes.RemocaoNaoNecessaria)))
        oList.Items.Add(New ListItem(ML.Valor("eDecisoes_APHNaoRealizado"), CStr(eDecisoes.APHNaoRealizado)))
        oList.Items.Add(New ListItem(ML.Valor("eDecisoes_Cancelado"), CStr(eDecisoes.Cancelado)))
        oList.Items.Add(New ListItem(ML.Valor("eDecisoes_MantemRegulacao"), CStr(eDecisoes.MantemRegulacao)))
        oList.Items.Add(New ListItem(ML.Valor("eDecisoes_TrasnferidoApoioRegulacao"), CStr(eDecisoes.TrasnferidoApoioRegulacao)))

    End Sub

    Public Shared Function Valor2Texto(Valor As eDecisoes) As String

        Select Case Valor
            Case eDecisoes.IntervencaoNecessariaEPossivel
                Return ML.Valor("eDecisoes_IntervencaoNecessáriaEPossivel")
            Case eDecisoes.IntervencaoNecessariaESemMeios
                Return ML.Valor("eDecisoes_IntervencaoNecessariaESemMeios")
            Case eDecisoes.IntervencaoNaoPertinente
                Return ML.Valor("eDecisoes_IntervencaoNaoPertinente")
            Case eDecisoes.SemDadosParaDecidir
                Return ML.Valor("eDecisoes_SemDadosParaDecidir")
            Case eDecisoes.NaoAtribuida
                Return ML.Valor("eDecisoes_NaoAtribuida")
            Case eDecisoes.RemocaoNecessariaEPossivel
                Return ML.Valor("eDecisoes_RemocaoNecessariaEPossivel")
            Case eDecisoes.RemocaoNaoNecessaria
                Return ML.Valor("eDecisoes_RemocaoNaoNecessaria")
            Case eDecisoes.APHNaoRealizado
                Return ML.Valor("eDecisoes_APHNaoRealizado")
            Case eDecisoes.Cancelado
                Return ML.Valor("eDecisoes_Cancelado")
            Case eDecisoes.MantemRegulacao
                Return ML.Valor("eDecisoes_MantemRegulacao")
            Case eDecisoes.TrasnferidoApoioRegulacao
                Return ML.Valor("eDecisoes_TrasnferidoApoioRegulacao")
            ' A value outside the listed members, such as an integer cast to eDecisoes, yields an
            ' empty string instead of throwing.
            Case Else
                Return String.Empty
        End Select

    End Function

    Public Shared Function Texto2Valor(Valor As String) As eDecisoes
        ' Each Case expression calls ML.Valor when it is evaluated, and cases are tried top to
        ' bottom, so the first label equal to Valor wins. Valor must match a whole label. Text
        ' that matches no label reaches the end without a Return, so the function yields the
        ' default eDecisoes value, zero.
        Select Case Valor
            Case ML.Valor("eDecisoes_IntervencaoNecessáriaEPossivel")
                Return eDecisoes.IntervencaoNecessariaEPossivel
            Case ML.Valor("eDecisoes_IntervencaoNecessariaESemMeios")
                Return eDecisoes.IntervencaoNecessariaESemMeios
            Case ML.Valor("eDecisoes_IntervencaoNaoPertinente")
                Return eDecisoes.IntervencaoNaoPertinente
            Case ML.Valor("eDecisoes_SemDadosParaDecidir")
                Return eDecisoes.SemDadosParaDecidir
            Case ML.Valor("eDecisoes_NaoAtribuida")
                Return eDecisoes.NaoAtribuida
            Case ML.Valor("eDecisoes_RemocaoNecessariaEPossivel")
                Return eDecisoes.RemocaoNecessariaEPossivel
            Case ML.Valor("eDecisoes_RemocaoNaoNecessaria")
                Return eDecisoes.RemocaoNaoNecessaria
            Case ML.Valor("eDecisoes_APHNaoRealizado")
                Return eDecisoes.APHNaoRealizado
            Case ML.Valor("eDecisoes_Cancelado")
                Return eDecisoes.Cancelado
            Case ML.Valor("eDecisoes_MantemRegulacao")
                Return eDecisoes.MantemRegulacao
            Case ML.Valor("eDecisoes_TrasnferidoApoioRegulacao")
                Return eDecisoes.TrasnferidoApoioRegulacao
        End Select

    End Function
#End Region

End Class
