''' <summary>
''' Translates the relationship values of the eRelacaoChamados enumeration to and from display
''' texts. Each text comes from TeldeRex.ML.Valor, keyed as "eRelacaoChamados_" followed by the
''' member name, so all three methods depend on the same ten keys. CarregaLista fills a list
''' control, Valor2Texto renders one value, and Texto2Valor reads a shown text back. Adding a
''' relationship means adding its key in all three places.
''' </summary>
Public Class BORelacaoChamados

    ''' <summary>
    ''' oList is late-bound, so any object with an Items collection offering Clear and Add works; a
    ''' missing member fails only at run time.
    ''' </summary>
    Public Shared Sub CarregaLista(ByRef oList As Object)

        ' Clearing first lets the list be reloaded without duplicating entries.
        oList.Items.Clear()
        ' Items carry integer values 0 to 9 in this fixed order, with NaoInformado first at 0 and
        ' Cunhado last at 9.
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eRelacaoChamados_NaoInformado"), 0))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eRelacaoChamados_Pais"), 1))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eRelacaoChamados_Irmaos"), 2))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eRelacaoChamados_Primos"), 3))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eRelacaoChamados_Tios"), 4))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eRelacaoChamados_Conhecidos"), 5))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eRelacaoChamados_Conjuge"), 6))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eRelacaoChamados_Filho"), 7))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eRelacaoChamados_Avos"), 8))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eRelacaoChamados_Cunhado"), 9))

    End Sub
    ''' <summary>
    ''' Looks up the same key that CarregaLista uses for that member.
    ''' </summary>
    Public Shared Function Valor2Texto(ByVal Valor As eRelacaoChamados) As String

        Select Case Valor
            Case eRelacaoChamados.Avos
                Return TeldeRex.ML.Valor("eRelacaoChamados_Avos")
            Case eRelacaoChamados.Conhecidos
                Return TeldeRex.ML.Valor("eRelacaoChamados_Conhecidos")
            Case eRelacaoChamados.Conjuge
                Return TeldeRex.ML.Valor("eRelacaoChamados_Conjuge")
            Case eRelacaoChamados.Cunhado
                Return TeldeRex.ML.Valor("eRelacaoChamados_Cunhado")
            Case eRelacaoChamados.Filho
                Return TeldeRex.ML.Valor("eRelacaoChamados_Filho")
            Case eRelacaoChamados.Irmaos
                Return TeldeRex.ML.Valor("eRelacaoChamados_Irmaos")
            Case eRelacaoChamados.NaoInformado
                Return TeldeRex.ML.Valor("eRelacaoChamados_NaoInformado")
            Case eRelacaoChamados.Pais
                Return TeldeRex.ML.Valor("eRelacaoChamados_Pais")
            Case eRelacaoChamados.Primos
                Return TeldeRex.ML.Valor("eRelacaoChamados_Primos")
            Case eRelacaoChamados.Tios
                Return TeldeRex.ML.Valor("eRelacaoChamados_Tios")
            ' Any value outside the ten members gives an empty string.
            Case Else
                Return String.Empty
        End Select

    End Function
    ''' <summary>
    ''' Cases are tried top to bottom, so if two keys translate to the same text, the earlier member
    ''' wins.
    ''' </summary>
    Public Shared Function Texto2Valor(ByVal Valor As String) As eRelacaoChamados

        Select Case Valor
            Case TeldeRex.ML.Valor("eRelacaoChamados_NaoInformado")
                Return eRelacaoChamados.NaoInformado
            Case TeldeRex.ML.Valor("eRelacaoChamados_Pais")
                Return eRelacaoChamados.Pais
            Case TeldeRex.ML.Valor("eRelacaoChamados_Irmaos")
                Return eRelacaoChamados.Irmaos
            Case TeldeRex.ML.Valor("eRelacaoChamados_Primos")
                Return eRelacaoChamados.Primos
            Case TeldeRex.ML.Valor("eRelacaoChamados_Tios")
                Return eRelacaoChamados.Tios
            Case TeldeRex.ML.Valor("eRelacaoChamados_Conhecidos")
                Return eRelacaoChamados.Conhecidos
            Case TeldeRex.ML.Valor("eRelacaoChamados_Conjuge")
                Return eRelacaoChamados.Conjuge
            Case TeldeRex.ML.Valor("eRelacaoChamados_Filho")
                Return eRelacaoChamados.Filho
            Case TeldeRex.ML.Valor("eRelacaoChamados_Avos")
                Return eRelacaoChamados.Avos
            Case TeldeRex.ML.Valor("eRelacaoChamados_Cunhado")
                ' Text matching no key falls out of the Select without a Return, so the function
                ' yields the enum's default zero value.
                Return eRelacaoChamados.Cunhado
        End Select

    End Function

End Class
