Imports EVTADOR.Checklist

''' <summary>
''' Vehicle and team checklist forms: a form set up with its question, value ranges and the
''' permission to answer it; a crew's inspection whose answers are judged against the ranges; the
''' pending photo; and the terms the crew accepts.
''' </summary>
Public Class ChecklistTests

    ''' <summary>A numeric question answered conforming on [10,20) and not conforming from 20 on.</summary>
    Private Shared Function NovaQuestaoNumerica(Nome As String) As BOChecklistQuestao
        ' CasasDecimais 0 makes answers to this question be judged as whole numbers, which the
        ' 19.6 case in the second test relies on. The question is saved before its ranges because
        ' each range needs the CodChecklistQuestao that Salva assigns.
        Dim questao As New BOChecklistQuestao With {.Nome = Nome, .TipoQuestao = eChecklistTipoQuestao.Numero, .CasasDecimais = 0,
            .Obrigatorio = True, .UltimoValor = False, .Ativo = True}
        questao.Salva()
        ' MaiorFechado is the inclusive lower bound and MenorAberto the exclusive upper bound, so
        ' this range is [10,20): 10 and 15 conform, 20 does not.
        Call New BOChecklistValorIntervalo With {.CodChecklistQuestao = questao.CodChecklistQuestao, .MaiorFechado = 10D, .MenorAberto = 20D, .Conforme = True}.Salva()
        ' With no MenorAberto the range has no upper bound, so every value from 20 up falls in it.
        ' Its Orientacao is what AvaliaResposta hands back, and its rule is reported as ">=20".
        Call New BOChecklistValorIntervalo With {.CodChecklistQuestao = questao.CodChecklistQuestao, .MaiorFechado = 20D, .Conforme = False, .Orientacao = "Esvaziar até 20 psi"}.Salva()
        Return questao
    End Function

    ''' <summary>
    ''' Builds an unsaved numeric answer and asserts that AvaliaResposta returns True. The tests
    ''' show True whenever the value could be judged, whether it conforms or not, even when it
    ''' matches no range. The caller reads the verdict from Conforme and RegraNaoConforme, and
    ''' orientacao is ByRef so the guidance of the matching range reaches the caller.
    ''' </summary>
    Private Shared Function Responde(questao As BOChecklistQuestao, valor As Decimal, ByRef orientacao As String) As BOChecklistResposta
        Dim resposta As New BOChecklistResposta With {.CodChecklistQuestao = questao.CodChecklistQuestao, .RespostaNumero = valor}
        Assert.True(resposta.AvaliaResposta(orientacao))
        Return resposta
    End Function

    <Fact>
    Public Sub VistoriaDaViaturaJulgaRespostasPelosIntervalos()
        Banco.Inicializa()
        ' The form: type, group, question with its ranges, and who may answer it.
        Dim tipo As New BOChecklistTipo With {.Nome = "Vistoria Viatura", .TipoObjeto = eChecklistTipoObjeto.Veiculo, .Ativo = True}
        tipo.Salva()
        ' The group is saved inactive and is made active only after a question has been linked to
        ' it.
        Dim grupo As New BOChecklistGrupo With {.Nome = "Vistoria Pneus", .TipoObjeto = eChecklistTipoObjeto.Veiculo, .Ativo = False}
        grupo.Salva()
        Dim questao = NovaQuestaoNumerica("Vistoria Calibragem dianteira")
        Call New BOChecklistQuestaoGrupo With {.CodChecklistGrupo = grupo.CodChecklistGrupo, .CodChecklistQuestao = questao.CodChecklistQuestao, .Ordem = 1}.Salva()
        ' The group is reloaded from storage before it is activated and saved again.
        grupo.Carrega(grupo.CodChecklistGrupo.Value)
        grupo.Ativo = True
        grupo.Salva()
        Call New BOChecklistGrupoTipo With {.CodChecklistTipo = tipo.CodChecklistTipo, .CodChecklistGrupo = grupo.CodChecklistGrupo, .Ordem = 1}.Salva()
        Dim permissao As New BOChecklistPermissao With {.Nome = "Vistoria Socorristas", .TipoPermissao = eChecklistTipoPermissao.Responder, .Ativo = True}
        permissao.Salva()
        ' The permission reaches user 5801 directly. The next line ties it to the group, which is
        ' how the type becomes answerable through it.
        Call New BOChecklistPermissaoUsuario With {.CodChecklistPermissao = permissao.CodChecklistPermissao, .CodUsuario = 5801}.Salva()
        Call New BOChecklistPermissaoEquipe With {.CodChecklistPermissao = permissao.CodChecklistPermissao, .CodChecklistGrupo = grupo.CodChecklistGrupo}.Salva()
        ' User 5801 holds the permission just granted, so the type is listed for that user. User
        ' 5802 has no permission row, so the same call with the same second argument returns
        ' nothing.
        Assert.Contains("Vistoria Viatura", BOChecklistTipo.ChecklistsAResponder(5801, 3).Select(Function(t) t.Nome))
        Assert.Empty(BOChecklistTipo.ChecklistsAResponder(5802, 3))

        ' The crew's inspection: 25 psi is above the conforming range.
        Dim avaliacao As New BOChecklistAvaliacao With {.CodChecklistTipo = tipo.CodChecklistTipo, .CodEquipe = 58, .CodUsuario = 5801, .CodVeiculo = 580, .Datahora = Now, .SemPendencias = False}
        avaliacao.Salva()
        ' Answers are attached to an evaluation group, not to the evaluation itself. This row
        ' joins the evaluation to the group whose question is answered.
        Dim avaliacaoGrupo As New BOChecklistAvaliacaoGrupo With {.CodChecklistAvaliacao = avaliacao.CodChecklistAvaliacao, .CodChecklistGrupo = grupo.CodChecklistGrupo, .Lacrado = False}
        avaliacaoGrupo.Salva()
        Dim orientacao As String = Nothing
        ' 25 falls only in the range from 20 upward, so the answer does not conform. Its rule
        ' reads ">=20" and the guidance is that range's Orientacao.
        Dim resposta = Responde(questao, 25D, orientacao)
        Assert.False(resposta.Conforme)
        Assert.Equal(">=20", resposta.RegraNaoConforme)
        Assert.Equal("Esvaziar até 20 psi", orientacao)
        ' Judging needed only the question code and the value. The answer is attached to its
        ' evaluation group only afterwards, and saved so that it gets the code RegistraAcao needs.
        resposta.CodChecklistAvaliacaoGrupo = avaliacaoGrupo.CodChecklistAvaliacaoGrupo
        resposta.Salva()
        ' The action is recorded against the saved answer's code, by user 5801, with type
        ' Solucionado. A generated CodChecklistAcao shows it was stored.
        Dim solucao = BOChecklistAcao.RegistraAcao(resposta.CodChecklistResposta.Value, 5801, eChecklistTipoAcao.Solucionado)
        Assert.True(solucao.CodChecklistAcao.HasValue)
        Dim ultima As New BOChecklistResposta
        ' This looks up the most recent answer to the question for vehicle object 580 and finds
        ' the 25 saved above.
        Assert.True(ultima.CarregaUltimaResposta(eChecklistTipoObjeto.Veiculo, questao.CodChecklistQuestao.Value, Nothing, 580))
        Assert.Equal(25D, ultima.RespostaNumero.Value)

        ' The photo of the tyre comes later; with it the inspection has nothing pending.
        Dim foto As New BOChecklistArquivo With {.CodChecklistResposta = resposta.CodChecklistResposta, .Nome = "pneu.jpg", .Tipo = 1}
        foto.Salva()
        ' The bytes are stored in a separate call after the row exists, because SalvaConteudo is
        ' keyed by the CodChecklistArquivo the row's Salva assigned.
        BOChecklistArquivo.SalvaConteudo(foto.CodChecklistArquivo.Value, {1, 2, 3})
        ' The evaluation was saved with SemPendencias False and the test never sets it again.
        ' Reloading therefore shows that the stored flag turned True once the photo was in place.
        Assert.True(avaliacao.Carrega(avaliacao.CodChecklistAvaliacao.Value) AndAlso avaliacao.SemPendencias.Value)
        Assert.True(foto.Carrega(foto.CodChecklistArquivo.Value))
        ' Reloading the file brings back its content byte for byte.
        Assert.Equal(New Byte() {1, 2, 3}, foto.Conteudo)
    End Sub

    <Fact>
    Public Sub RespostasForaDaFaixaArredondadasEOpcoesDesconhecidas()
        Banco.Inicializa()
        Dim questao = NovaQuestaoNumerica("Vistoria Calibragem traseira")
        Dim orientacao As String = Nothing
        ' 15 lies inside [10,20), so it conforms.
        Assert.True(Responde(questao, 15D, orientacao).Conforme)
        ' With no decimals 19.6 is read as 20, which is not conforming.
        Assert.False(Responde(questao, 19.6D, orientacao).Conforme)
        ' 9 is below every range and matches none. AvaliaResposta still returns True, as Responde
        ' asserts, but the answer does not conform and its rule is a fixed text, not a range.
        Dim abaixo = Responde(questao, 9D, orientacao)
        Assert.False(abaixo.Conforme)
        Assert.Equal("Valor fora dos intervalos cadastrados", abaixo.RegraNaoConforme)

        ' A choice question is activated only once it has its options, and an unknown option fails.
        Dim escolha As New BOChecklistQuestao With {.Nome = "Vistoria Estado do estepe", .TipoQuestao = eChecklistTipoQuestao.SelecaoSimples,
            .Obrigatorio = True, .UltimoValor = False, .Ativo = True}
        ' Saving an active choice question that has no options raises an ApplicationException. Its
        ' message is the localized text behind that ML key.
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() escolha.Salva())
        Assert.Equal(ML.Valor("wChecklistAvisoQuestaoSemValores"), ex.Message)
        ' Saving the question inactive is allowed and gives it the code its options must refer to.
        escolha.Ativo = False
        escolha.Salva()
        Call New BOChecklistValorLista With {.CodChecklistQuestao = escolha.CodChecklistQuestao, .Valor = "Furado", .Conforme = False, .Orientacao = "Trocar"}.Salva()
        ' The question is reloaded so it is activated from its stored state, which now includes
        ' the "Furado" option.
        escolha.Carrega(escolha.CodChecklistQuestao.Value)
        escolha.Ativo = True
        escolha.Salva()
        ' "Furado" is a listed option marked not conforming. Evaluation succeeds, the rule is the
        ' option text itself, and the guidance is that option's Orientacao, "Trocar".
        Dim resposta As New BOChecklistResposta With {.CodChecklistQuestao = escolha.CodChecklistQuestao, .RespostaTexto = "Furado"}
        Assert.True(resposta.AvaliaResposta(orientacao))
        Assert.Equal({"Furado", "Trocar"}, {resposta.RegraNaoConforme, orientacao})
        ' "Careca" is not among the options, so AvaliaResposta returns False instead of a verdict.
        resposta.RespostaTexto = "Careca"
        Assert.False(resposta.AvaliaResposta(orientacao))
    End Sub

    <Fact>
    Public Sub TermoNovoEncerraOVigenteEOAceiteFicaRegistrado()
        Banco.Inicializa()
        ' Every term shares title, text and acceptance wording and differs only by name. Each is
        ' saved so it has a CodChecklistTermo for IniciaVigencia.
        Dim Termo = Function(Nome As String)
                        Dim t As New BOChecklistTermo With {.Nome = Nome, .Titulo = "Uso da viatura", .Texto = "Confiro a viatura.", .Aceite = "Aceito"}
                        t.Salva()
                        Return t
                    End Function
        Dim primeiro = Termo("Vistoria Termo 1"), segundo = Termo("Vistoria Termo 2")
        BOChecklistTermo.IniciaVigencia(primeiro.CodChecklistTermo)
        ' Starting the second term's validity ends the first one. The current term becomes the
        ' second, and the reloaded first term has Fim filled.
        BOChecklistTermo.IniciaVigencia(segundo.CodChecklistTermo)
        Assert.Equal(segundo.CodChecklistTermo, BOChecklistTermo.CarregaTermoVigente().CodChecklistTermo)
        primeiro.Carrega(primeiro.CodChecklistTermo.Value)
        Assert.True(primeiro.Fim.HasValue)
        ' A term that has already had a validity period cannot start another. The reason sits in
        ' InnerException, so IniciaVigencia wraps the underlying error in the ApplicationException
        ' it throws.
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() BOChecklistTermo.IniciaVigencia(primeiro.CodChecklistTermo))
        Assert.Equal("Termo informado já esteve vigente. Um termo não pode ter mais de um período de vigência.", ex.InnerException.Message)

        ' The acceptance is recorded for the pair of user and term, and CarregaAK1 finds it by
        ' that same pair.
        BOChecklistTermoAceito.AceitaTermo(5801, segundo.CodChecklistTermo.Value)
        Dim aceito As New BOChecklistTermoAceito
        Assert.True(aceito.CarregaAK1(5801, segundo.CodChecklistTermo.Value))
    End Sub

    <Fact>
    Public Sub RespostaMultiplaCorrigidaPassaAConforme()
        Banco.Inicializa()
        ' The question is created inactive, and its two options are added after it has a code.
        Dim questao As New BOChecklistQuestao With {.Nome = "Vistoria Itens do kit", .TipoQuestao = eChecklistTipoQuestao.SelecaoMultipla,
            .Obrigatorio = True, .UltimoValor = False, .Ativo = False}
        questao.Salva()
        Call New BOChecklistValorLista With {.CodChecklistQuestao = questao.CodChecklistQuestao, .Valor = "Vencido", .Conforme = False, .Orientacao = "Repor"}.Salva()
        Call New BOChecklistValorLista With {.CodChecklistQuestao = questao.CodChecklistQuestao, .Valor = "Completo", .Conforme = True}.Salva()
        Dim orientacao As String = Nothing
        Dim resposta As New BOChecklistResposta With {.CodChecklistQuestao = questao.CodChecklistQuestao, .RespostaTexto = "Vencido"}
        ' "Vencido" is a non-conforming option, so evaluation succeeds with Conforme False.
        Assert.True(resposta.AvaliaResposta(orientacao) AndAlso resposta.Conforme = False)
        ' Evaluated again once the kit is complete, the same answer becomes conforming.
        resposta.RespostaTexto = "Completo"
        ' AvaliaResposta recomputes Conforme from the current RespostaTexto on each call. It does
        ' not keep the earlier False.
        Assert.True(resposta.AvaliaResposta(orientacao))
        Assert.True(resposta.Conforme)
    End Sub

    <Fact>
    Public Sub PermissaoDeIntegranteAchadaPelaChave()
        Banco.Inicializa()
        Dim permissao As New BOChecklistPermissao With {.Nome = "Vistoria Integrantes", .TipoPermissao = eChecklistTipoPermissao.Responder, .Ativo = True}
        permissao.Salva()
        ' Two rows share user, permission and Integrante. They differ only in CodRegiao, which is
        ' absent here and 58 on the next line.
        Call New BOChecklistPermissaoUsuario With {.CodChecklistPermissao = permissao.CodChecklistPermissao, .CodUsuario = 5803, .Integrante = True}.Salva()
        Call New BOChecklistPermissaoUsuario With {.CodChecklistPermissao = permissao.CodChecklistPermissao, .CodUsuario = 5803, .Integrante = True, .CodRegiao = 58}.Salva()
        Dim achada As New BOChecklistPermissaoUsuario
        ' The region is part of the AK1 key. Nothing selects the row without a region, and 58
        ' selects the other row.
        Assert.True(achada.CarregaAK1(5803, permissao.CodChecklistPermissao.Value, True, Nothing, Nothing))
        Assert.True(achada.Integrante.Value AndAlso Not achada.CodRegiao.HasValue)
        Assert.True(achada.CarregaAK1(5803, permissao.CodChecklistPermissao.Value, True, Nothing, 58))
    End Sub

    <Fact>
    Public Sub ListaDosGruposDoTipoMostraGrupoETipo()
        Banco.Inicializa()
        ' Type and group are both inactive, and the grouping list still shows their link.
        Dim tipo As New BOChecklistTipo With {.Nome = "Vistoria Lista", .TipoObjeto = eChecklistTipoObjeto.Veiculo, .Ativo = False}
        tipo.Salva()
        Dim grupo As New BOChecklistGrupo With {.Nome = "Vistoria Lista Cabine", .TipoObjeto = eChecklistTipoObjeto.Veiculo, .Ativo = False}
        grupo.Salva()
        Call New BOChecklistGrupoTipo With {.CodChecklistTipo = tipo.CodChecklistTipo, .CodChecklistGrupo = grupo.CodChecklistGrupo, .Ordem = 1}.Salva()
        Using lista As New ListBox
            BOChecklistGrupoTipo.CarregaListaAK1(lista, New FiltroChecklistGrupoTipo With {.CodChecklistTipo = tipo.CodChecklistTipo})
            ' Each item's text is the group code, " - ", then the type code.
            Assert.Equal($"{grupo.CodChecklistGrupo} - {tipo.CodChecklistTipo}", Assert.Single(lista.Items.Cast(Of SyleNia.ListItem)()).Text)
        End Using
    End Sub

    <Fact>
    Public Sub QuestaoSalvaDeNovoSemRecarregar()
        Banco.Inicializa()
        Dim questao As New BOChecklistQuestao With {.Nome = "Vistoria Extintor", .TipoQuestao = eChecklistTipoQuestao.SelecaoSimples,
            .Obrigatorio = True, .UltimoValor = False, .Ativo = False}
        ' The question is saved inactive, because an active choice question without options is
        ' refused. The option added next lets the activation below succeed.
        questao.Salva()
        Call New BOChecklistValorLista With {.CodChecklistQuestao = questao.CodChecklistQuestao, .Valor = "Carregado", .Conforme = True}.Salva()
        ' The same object, just inserted, is activated and saved again.
        questao.Ativo = True
        questao.Salva()
        ' After the first Salva the object keeps its new CodChecklistQuestao. The reload shows
        ' that the second Salva updated that stored row.
        Assert.True(questao.Carrega(questao.CodChecklistQuestao.Value) AndAlso questao.Ativo)
    End Sub

    <Fact>
    Public Sub GrupoSalvoDeNovoSemRecarregar()
        Banco.Inicializa()
        Dim grupo As New BOChecklistGrupo With {.Nome = "Vistoria Bancos", .TipoObjeto = eChecklistTipoObjeto.Veiculo, .Ativo = False}
        ' After this Salva CodChecklistGrupo holds the new code. The second Salva and the reload
        ' both depend on it.
        grupo.Salva()
        ' The same object, just inserted, is renamed and saved again.
        grupo.Nome = "Vistoria Bancos Traseiros"
        grupo.Salva()
        Assert.True(grupo.Carrega(grupo.CodChecklistGrupo.Value))
        Assert.Equal("Vistoria Bancos Traseiros", grupo.Nome)
    End Sub

End Class
