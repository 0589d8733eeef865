''' <summary>
''' Maps each eClassificacaoLigacao member to its text through TeldeRex.ML.Valor, under the key
''' "eClassificacaoLigacao_" plus the member name. A new member needs a matching line in
''' CarregaLista, Valor2Texto and Texto2Valor. If one is left out, the list omits the member,
''' Valor2Texto returns an empty string, or Texto2Valor falls back to the enum's zero value.
''' </summary>
Public Class BOClassificacaoLigacao

    ''' <summary>
    ''' Fills any list object passed in with one entry per classification, pairing the text from
    ''' TeldeRex.ML.Valor with the enum value. Because oList is typed Object, Items.Clear and
    ''' Items.Add are bound at run time. A caller may pass any object whose Items member offers
    ''' those methods; passing something else compiles but fails when the call is made. The
    ''' parameter is ByRef but never reassigned, so only the list's contents change.
    ''' </summary>
    Public Shared Sub CarregaLista(ByRef oList As Object)
        ' Clearing first makes the call repeatable. Calling it again, for example after the texts
        ' returned by TeldeRex.ML.Valor change, rebuilds the list instead of appending a second
        ' copy of every entry.
        oList.Items.Clear()
        ' The order of these Add calls is the order the entries appear in the list. It follows the
        ' same sequence as the Case branches below, so the three members can be compared line by
        ' line when a classification is added. Each text is fetched when the list is loaded, and
        ' the entries keep that text until the next call.
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eClassificacaoLigacao_Chamando"), eClassificacaoLigacao.Chamando))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eClassificacaoLigacao_Atendida"), eClassificacaoLigacao.Atendida))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eClassificacaoLigacao_Transferida"), eClassificacaoLigacao.Transferida))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eClassificacaoLigacao_Informacoes"), eClassificacaoLigacao.Informacoes))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eClassificacaoLigacao_Engano"), eClassificacaoLigacao.Engano))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eClassificacaoLigacao_Trote"), eClassificacaoLigacao.Trote))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eClassificacaoLigacao_Repetida"), eClassificacaoLigacao.Repetida))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eClassificacaoLigacao_ForaAbrangencia"), eClassificacaoLigacao.ForaAbrangencia))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eClassificacaoLigacao_Regulacao"), eClassificacaoLigacao.Regulacao))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eClassificacaoLigacao_ConfirmacaoEndereco"), eClassificacaoLigacao.ConfirmacaoEndereco))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eClassificacaoLigacao_ConfirmacaoPaciente"), eClassificacaoLigacao.ConfirmacaoPaciente))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eClassificacaoLigacao_ConfirmacaoLeito"), eClassificacaoLigacao.ConfirmacaoLeito))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eClassificacaoLigacao_ComunicacaoEquipe"), eClassificacaoLigacao.ComunicacaoEquipe))
        ' Both unclassified states, here and NaoClassificadaPorInercia further down, are added
        ' like any other member, so nothing in this method keeps a user from picking them.
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eClassificacaoLigacao_NaoClassificada"), eClassificacaoLigacao.NaoClassificada))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eClassificacaoLigacao_Interrompida"), eClassificacaoLigacao.Interrompida))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eClassificacaoLigacao_Decisao"), eClassificacaoLigacao.Decisao))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eClassificacaoLigacao_ConfirmacaoMedico"), eClassificacaoLigacao.ConfirmacaoMedico))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eClassificacaoLigacao_ConfirmacaoTransp"), eClassificacaoLigacao.ConfirmacaoTransp))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eClassificacaoLigacao_ConfirmacaoResponsavel"), eClassificacaoLigacao.ConfirmacaoResponsavel))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eClassificacaoLigacao_ComunicacaoHospital"), eClassificacaoLigacao.ComunicacaoHospital))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eClassificacaoLigacao_Atrelada"), eClassificacaoLigacao.Atrelada))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eClassificacaoLigacao_ServicoApoio"), eClassificacaoLigacao.ServicoApoio))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eClassificacaoLigacao_Abandonada"), eClassificacaoLigacao.Abandonada))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eClassificacaoLigacao_NaoClassificadaPorInercia"), eClassificacaoLigacao.NaoClassificadaPorInercia))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eClassificacaoLigacao_RadioOperacao"), eClassificacaoLigacao.RadioOperacao))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eClassificacaoLigacao_Conferencia"), eClassificacaoLigacao.Conferencia))
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eClassificacaoLigacao_Voluntario"), eClassificacaoLigacao.Voluntario))
        ' This is the last entry, so a member added after it shows at the bottom of the list.
        oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eClassificacaoLigacao_Consulta"), eClassificacaoLigacao.Consulta))
    End Sub

    ''' <summary>
    ''' Returns the display text for one classification by matching it to its key and asking
    ''' TeldeRex.ML.Valor for that key. Example: Valor2Texto(eClassificacaoLigacao.Trote) matches
    ''' the Trote branch and returns ML.Valor("eClassificacaoLigacao_Trote"). Passing that result to
    ''' Texto2Valor gives Trote back, as long as no earlier key yields the same text.
    ''' </summary>
    Public Shared Function Valor2Texto(ByVal Valor As eClassificacaoLigacao) As String
        ' The Case values here are enum constants, so unlike Texto2Valor this calls ML.Valor only
        ' once, inside the branch that matches.
        Select Case Valor
            Case eClassificacaoLigacao.Chamando
                Valor2Texto = TeldeRex.ML.Valor("eClassificacaoLigacao_Chamando")
            Case eClassificacaoLigacao.Atendida
                Valor2Texto = TeldeRex.ML.Valor("eClassificacaoLigacao_Atendida")
            Case eClassificacaoLigacao.Transferida
                Valor2Texto = TeldeRex.ML.Valor("eClassificacaoLigacao_Transferida")
            Case eClassificacaoLigacao.Informacoes
                Valor2Texto = TeldeRex.ML.Valor("eClassificacaoLigacao_Informacoes")
            Case eClassificacaoLigacao.Engano
                Valor2Texto = TeldeRex.ML.Valor("eClassificacaoLigacao_Engano")
            Case eClassificacaoLigacao.Trote
                Valor2Texto = TeldeRex.ML.Valor("eClassificacaoLigacao_Trote")
            Case eClassificacaoLigacao.Repetida
                Valor2Texto = TeldeRex.ML.Valor("eClassificacaoLigacao_Repetida")
            Case eClassificacaoLigacao.ForaAbrangencia
                Valor2Texto = TeldeRex.ML.Valor("eClassificacaoLigacao_ForaAbrangencia")
            Case eClassificacaoLigacao.Regulacao
                Valor2Texto = TeldeRex.ML.Valor("eClassificacaoLigacao_Regulacao")
            Case eClassificacaoLigacao.ConfirmacaoEndereco
                Valor2Texto = TeldeRex.ML.Valor("eClassificacaoLigacao_ConfirmacaoEndereco")
            Case eClassificacaoLigacao.ConfirmacaoPaciente
                Valor2Texto = TeldeRex.ML.Valor("eClassificacaoLigacao_ConfirmacaoPaciente")
            Case eClassificacaoLigacao.ConfirmacaoLeito
                Valor2Texto = TeldeRex.ML.Valor("eClassificacaoLigacao_ConfirmacaoLeito")
            Case eClassificacaoLigacao.ComunicacaoEquipe
                Valor2Texto = TeldeRex.ML.Valor("eClassificacaoLigacao_ComunicacaoEquipe")
            Case eClassificacaoLigacao.NaoClassificada
                Valor2Texto = TeldeRex.ML.Valor("eClassificacaoLigacao_NaoClassificada")
            Case eClassificacaoLigacao.Interrompida
                Valor2Texto = TeldeRex.ML.Valor("eClassificacaoLigacao_Interrompida")
            Case eClassificacaoLigacao.Decisao
                Valor2Texto = TeldeRex.ML.Valor("eClassificacaoLigacao_Decisao")
            Case eClassificacaoLigacao.ConfirmacaoMedico
                Valor2Texto = TeldeRex.ML.Valor("eClassificacaoLigacao_ConfirmacaoMedico")
            Case eClassificacaoLigacao.ConfirmacaoTransp
                Valor2Texto = TeldeRex.ML.Valor("eClassificacaoLigacao_ConfirmacaoTransp")
            Case eClassificacaoLigacao.ConfirmacaoResponsavel
                Valor2Texto = TeldeRex.ML.Valor("eClassificacaoLigacao_ConfirmacaoResponsavel")
            Case eClassificacaoLigacao.ComunicacaoHospital
                Valor2Texto = TeldeRex.ML.Valor("eClassificacaoLigacao_ComunicacaoHospital")
            Case eClassificacaoLigacao.Atrelada
                Valor2Texto = TeldeRex.ML.Valor("eClassificacaoLigacao_Atrelada")
            Case eClassificacaoLigacao.ServicoApoio
                Valor2Texto = TeldeRex.ML.Valor("eClassificacaoLigacao_ServicoApoio")
            Case eClassificacaoLigacao.Abandonada
                Valor2Texto = TeldeRex.ML.Valor("eClassificacaoLigacao_Abandonada")
            Case eClassificacaoLigacao.NaoClassificadaPorInercia
                Valor2Texto = TeldeRex.ML.Valor("eClassificacaoLigacao_NaoClassificadaPorInercia")
            Case eClassificacaoLigacao.RadioOperacao
                Valor2Texto = TeldeRex.ML.Valor("eClassificacaoLigacao_RadioOperacao")
            Case eClassificacaoLigacao.Conferencia
                Valor2Texto = TeldeRex.ML.Valor("eClassificacaoLigacao_Conferencia")
            Case eClassificacaoLigacao.Voluntario
                Valor2Texto = TeldeRex.ML.Valor("eClassificacaoLigacao_Voluntario")
            Case eClassificacaoLigacao.Consulta
                Valor2Texto = TeldeRex.ML.Valor("eClassificacaoLigacao_Consulta")
            ' Reached when the argument matches no listed member. That happens with an integer
            ' cast to eClassificacaoLigacao that lies outside the enum, such as a stored number,
            ' or with a member that has no branch here.
            Case Else
                ' Texto2Valor does not map an empty result back to a member. Unless some key
                ' translates to an empty string, passing it there falls through to the enum's zero
                ' value.
                Valor2Texto = String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Reverse of Valor2Texto: turns a display text, such as the text of an item chosen in a list
    ''' filled by CarregaLista, back into its classification. There is no Case Else. When no branch
    ''' matches, the function's return variable is never assigned and keeps the default of
    ''' eClassificacaoLigacao, the member whose value is zero, so an unknown text cannot be told
    ''' apart from that member.
    ''' </summary>
    Public Shared Function Texto2Valor(ByVal Valor As String) As eClassificacaoLigacao
        ' The Case expressions are evaluated in order until one matches, so a lookup may call
        ' TeldeRex.ML.Valor up to 27 times. If two keys give the same text, the earlier Case always
        ' wins. The later classification can then never be returned, so every label has to be
        ' distinct.
        Select Case Valor
            ' Each Case compares Valor with the current result of ML.Valor using Visual Basic
            ' string comparison, which follows the Option Compare setting. Under the default
            ' binary setting, a change of letter case or an extra space gives no match. A Nothing
            ' argument compares equal to an empty string, so it only matches a key whose text is
            ' empty. Example: for the Engano text, ML.Valor is called for Chamando, Atendida,
            ' Transferida, Informacoes and then Engano, five calls, before Engano is returned.
            Case TeldeRex.ML.Valor("eClassificacaoLigacao_Chamando")
                Texto2Valor = eClassificacaoLigacao.Chamando
            Case TeldeRex.ML.Valor("eClassificacaoLigacao_Atendida")
                Texto2Valor = eClassificacaoLigacao.Atendida
            Case TeldeRex.ML.Valor("eClassificacaoLigacao_Transferida")
                Texto2Valor = eClassificacaoLigacao.Transferida
            Case TeldeRex.ML.Valor("eClassificacaoLigacao_Informacoes")
                Texto2Valor = eClassificacaoLigacao.Informacoes
            Case TeldeRex.ML.Valor("eClassificacaoLigacao_Engano")
                Texto2Valor = eClassificacaoLigacao.Engano
            Case TeldeRex.ML.Valor("eClassificacaoLigacao_Trote")
                Texto2Valor = eClassificacaoLigacao.Trote
            Case TeldeRex.ML.Valor("eClassificacaoLigacao_Repetida")
                Texto2Valor = eClassificacaoLigacao.Repetida
            Case TeldeRex.ML.Valor("eClassificacaoLigacao_ForaAbrangencia")
                Texto2Valor = eClassificacaoLigacao.ForaAbrangencia
            Case TeldeRex.ML.Valor("eClassificacaoLigacao_Regulacao")
                Texto2Valor = eClassificacaoLigacao.Regulacao
            Case TeldeRex.ML.Valor("eClassificacaoLigacao_ConfirmacaoEndereco")
                Texto2Valor = eClassificacaoLigacao.ConfirmacaoEndereco
            Case TeldeRex.ML.Valor("eClassificacaoLigacao_ConfirmacaoPaciente")
                Texto2Valor = eClassificacaoLigacao.ConfirmacaoPaciente
            Case TeldeRex.ML.Valor("eClassificacaoLigacao_ConfirmacaoLeito")
                Texto2Valor = eClassificacaoLigacao.ConfirmacaoLeito
            Case TeldeRex.ML.Valor("eClassificacaoLigacao_ComunicacaoEquipe")
                Texto2Valor = eClassificacaoLigacao.ComunicacaoEquipe
            Case TeldeRex.ML.Valor("eClassificacaoLigacao_NaoClassificada")
                Texto2Valor = eClassificacaoLigacao.NaoClassificada
            Case TeldeRex.ML.Valor("eClassificacaoLigacao_Interrompida")
                Texto2Valor = eClassificacaoLigacao.Interrompida
            Case TeldeRex.ML.Valor("eClassificacaoLigacao_Decisao")
                Texto2Valor = eClassificacaoLigacao.Decisao
            Case TeldeRex.ML.Valor("eClassificacaoLigacao_ConfirmacaoMedico")
                Texto2Valor = eClassificacaoLigacao.ConfirmacaoMedico
            Case TeldeRex.ML.Valor("eClassificacaoLigacao_ConfirmacaoTransp")
                Texto2Valor = eClassificacaoLigacao.ConfirmacaoTransp
            Case TeldeRex.ML.Valor("eClassificacaoLigacao_ConfirmacaoResponsavel")
                Texto2Valor = eClassificacaoLigacao.ConfirmacaoResponsavel
            Case TeldeRex.ML.Valor("eClassificacaoLigacao_ComunicacaoHospital")
                Texto2Valor = eClassificacaoLigacao.ComunicacaoHospital
            Case TeldeRex.ML.Valor("eClassificacaoLigacao_Atrelada")
                Texto2Valor = eClassificacaoLigacao.Atrelada
            Case TeldeRex.ML.Valor("eClassificacaoLigacao_ServicoApoio")
                Texto2Valor = eClassificacaoLigacao.ServicoApoio
            Case TeldeRex.ML.Valor("eClassificacaoLigacao_Abandonada")
                Texto2Valor = eClassificacaoLigacao.Abandonada
            Case TeldeRex.ML.Valor("eClassificacaoLigacao_NaoClassificadaPorInercia")
                Texto2Valor = eClassificacaoLigacao.NaoClassificadaPorInercia
            Case TeldeRex.ML.Valor("eClassificacaoLigacao_RadioOperacao")
                Texto2Valor = eClassificacaoLigacao.RadioOperacao
            Case TeldeRex.ML.Valor("eClassificacaoLigacao_Conferencia")
                Texto2Valor = eClassificacaoLigacao.Conferencia
            Case TeldeRex.ML.Valor("eClassificacaoLigacao_Voluntario")
                Texto2Valor = eClassificacaoLigacao.Voluntario
            ' The texts are looked up anew on every call, so the result follows whatever ML.Valor
            ' returns at that moment. A text captured earlier, for example from a list filled
            ' before the texts changed, may no longer match and then yields the zero value.
            Case TeldeRex.ML.Valor("eClassificacaoLigacao_Consulta")
                Texto2Valor = eClassificacaoLigacao.Consulta
        End Select

    End Function

End Class
