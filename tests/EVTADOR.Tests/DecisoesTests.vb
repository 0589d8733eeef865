Imports SAPHPBO.Enumeradores
Imports EVTADOR.SuporteOperacoes.Decisao

''' <summary>
''' The regulator's decisions through BODecisao.RegistraDecisao: the rules of
''' DecisaoValidadorRegistro, the steps of DecisaoRegistrador and the team's events after them.
''' </summary>
Public Class DecisoesTests

    ''' <summary>A call sent to a team at opening, under the parameters its diagnosis asks for; the action runs with them and puts them back.</summary>
    Private Shared Sub ComChamadoEnviado(prefixo As String, acao As Action(Of CenarioOperacao, BOEquipe, SuporteOperacoes.Abertura.ChamadoAberturaDados))
        ' Each scenario holds a user with the right to open rescue calls and the right to regulate
        ' mobile teams. Each team is named after the prefix.
        Dim c = CenarioOperacao.Novo(prefixo, eDireitos.AberturaChamadoSocorro, eDireitos.RegularChamadoEqMovel)
        Dim equipe = c.NovaEquipe(prefixo & " USA", String.Empty)
        ' Sets three Bit parameters to True and keeps the Action that restores each one. They run
        ' in Finally, so they run even when an assertion inside acao fails.
        Dim desfaz = {DefineParametro(eParametros.PacienteExistenteSocorro, eTiposValorParametro.Bit, True),
                      DefineParametro(eParametros.DiagPrimeiraDecisao, eTiposValorParametro.Bit, True),
                      DefineParametro(eParametros.DiagDemaisSocorros, eTiposValorParametro.Bit, True)}
        Try
            ' Opens the call for a patient named after the prefix, sends the team at opening and
            ' uses a new rescue type. The resulting data goes to acao.
            acao(c, equipe, c.AbreChamadoComEquipe("Ana " & prefixo, equipe, CenarioOperacao.NovoTipoSocorro(prefixo & " Trauma")))
        Finally
            For Each d In desfaz
                d()
            Next
        End Try
    End Sub

    ''' <summary>
    ''' Decision data for the opened patient and team. The start is two minutes back, which gives
    ''' the TempoDecisao checked below.
    ''' </summary>
    Private Shared Function Decisao(c As CenarioOperacao, abertura As SuporteOperacoes.Abertura.ChamadoAberturaDados, tipo As eTipoDecisao, qual As eDecisoes) As RegistroDecisaoDados
        Return New RegistroDecisaoDados With {.MotivoChamado = eMotivo.Socorro, .Decisao = New BODecisao With {
            .CodPaciente = abertura.Paciente.CodPaciente, .CodUsuario = c.Usuario.CodUsuario, .TipoDecisao = tipo, .Decisao = qual,
            .CodEquipe = abertura.Decisao.CodEquipe, .CodigoAcionamento = eCodigoAcionamento.Codigo1, .CodTs = abertura.Decisao.CodTs,
            .Gravidade = 2, .Medicalizado = False, .DatahoraInicio = Date.Now.AddMinutes(-2), .Descricao = "Regulação"}}
    End Function

    <Fact>
    Public Sub PrimeiraDecisaoDoReguladorGravaDecisaoEPoeOChamadoEmMissao()
        Banco.Inicializa()
        ComChamadoEnviado("Decisao",
            Sub(c, equipe, abertura)
                Dim dados = Decisao(c, abertura, eTipoDecisao.Primeira, eDecisoes.IntervencaoNecessariaEPossivel)

                ' Solicitante is the opened call; the refused cases pass an injector with none.
                Dim resposta = BODecisao.RegistraDecisao(New BODecisao.InjetorDependencias With {.Solicitante = abertura.Chamado}, dados)

                Assert.True(resposta.Sucesso, CenarioOperacao.Texto(resposta.Mensagens))
                Dim gravada As New BODecisao
                Assert.True(gravada.Carrega(resposta.CodDecisao.Value))
                Assert.Equal(CInt(eDecisoes.IntervencaoNecessariaEPossivel), gravada.Decisao)
                Assert.Equal(CInt(eTipoDecisao.Primeira), gravada.TipoDecisao)
                Assert.Equal(equipe.CodEquipe, gravada.CodEquipe)
                Assert.Equal(abertura.Origem.CodLocal, gravada.CodLocal)
                ' Trace: the start was 2 minutes ago, about 120 seconds. The range 100 to 200
                ' leaves room for the time the test takes.
                Assert.InRange(gravada.TempoDecisao.Value, 100.0F, 200.0F)
                Dim chamado As New BOChamado
                chamado.Carrega(abertura.Chamado.CodChamado.Value)
                Assert.Equal(CInt(eSituacaoChamado.Missao), chamado.Situacao)
                Dim paciente As New BOPaciente
                paciente.Carrega(abertura.Paciente.CodPaciente.Value)
                Assert.Equal(CInt(eSituacaoPaciente.Atendimento), paciente.Situacao)
                Dim andamento As New BOAndamento
                andamento.CarregaAK1(chamado.CodChamado)
                Assert.Equal(gravada.CodDecisao, andamento.CodDecisao)
                Assert.Equal(BODecisoes.Valor2Texto(eDecisoes.IntervencaoNecessariaEPossivel), andamento.DecisaoStr)
                Assert.Equal("Decisao Operador", andamento.Medico)
            End Sub)
    End Sub

    <Fact>
    Public Sub RegraRecusadaDevolveSuaMensagemEAEtapaNaoGrava()
        Banco.Inicializa()
        ' A scenario created without any rights, whose user every regulation should refuse.
        Dim semDireito = CenarioOperacao.Novo("SemDireito")
        ComChamadoEnviado("Recusa",
            Sub(c, equipe, abertura)
                Dim casos As New List(Of (Dados As RegistroDecisaoDados, Escopo As String, Mensagem As String))
                Dim futura = Decisao(c, abertura, eTipoDecisao.Primeira, eDecisoes.IntervencaoNaoPertinente)
                ' Each case breaks one rule, and its scope and message are expected as the only
                ' reply.
                futura.Decisao.DatahoraInicio = Date.Now.AddHours(1)
                casos.Add((futura, "Decisao.DatahoraInicio", "Datahora de início da decisão é maior que o momento atual!"))
                ' A removal decision does not fit the Primeira type.
                casos.Add((Decisao(c, abertura, eTipoDecisao.Primeira, eDecisoes.RemocaoNecessariaEPossivel), "Decisao.Decisao", "Decisão incompatível com tipo de decisão!"))
                Dim alheia = Decisao(c, abertura, eTipoDecisao.Primeira, eDecisoes.IntervencaoNaoPertinente)
                alheia.Decisao.CodUsuario = semDireito.Usuario.CodUsuario
                casos.Add((alheia, "Decisao.CodUsuario", "Usuário não possui as permissões necessárias!"))
                ' MantemRegulacao is sent without CodMotivoManterRegulacao; its message comes from
                ' the ML text table.
                casos.Add((Decisao(c, abertura, eTipoDecisao.Primeira, eDecisoes.MantemRegulacao), "Decisao.CodMotivoManterRegulacao", ML.Valor("frmChDecisao.msg.007a")))

                For Each caso In casos
                    ' CodEquipe is cleared in every case, and with that exactly one message is
                    ' expected per case.
                    caso.Dados.Decisao.CodEquipe = Nothing
                    Dim resposta = BODecisao.RegistraDecisao(New BODecisao.InjetorDependencias, caso.Dados)
                    Assert.False(resposta.Sucesso)
                    Assert.Equal((caso.Escopo, caso.Mensagem), (resposta.Mensagens.Single().Escopo, resposta.Mensagens.Single().Mensagem))
                Next
                ' It is the call's present reason, multiple rescue, that forbids a change.
                Dim chamado As New BOChamado
                chamado.Carrega(abertura.Chamado.CodChamado.Value)
                ' The stored call's reason is changed, while the data sent still says Socorro.
                chamado.Motivo = eMotivo.SocorroMultiplo
                chamado.Salva()
                Dim trocaMotivo = Decisao(c, abertura, eTipoDecisao.Primeira, eDecisoes.IntervencaoNaoPertinente)
                trocaMotivo.Decisao.CodEquipe = Nothing
                Dim recusa = BODecisao.RegistraDecisao(New BODecisao.InjetorDependencias, trocaMotivo).Mensagens.Single()
                Assert.Equal(("MotivoChamado", "O motivo de chamado atual não permite alteração!"), (recusa.Escopo, recusa.Mensagem))
                ' Only the decision made at opening exists, so no refused case was written.
                Assert.Single(BODecisao.CarregaArray(New FiltroDecisao With {.CodPaciente = abertura.Paciente.CodPaciente}))
            End Sub)
    End Sub

    <Fact>
    Public Sub SegundaDecisaoComAEquipePedeConfirmacaoEEncerraSuaMissao()
        Banco.Inicializa()
        ComChamadoEnviado("Segunda",
            Sub(c, equipe, abertura)
                Dim dados = Decisao(c, abertura, eTipoDecisao.Segunda, eDecisoes.RemocaoNaoNecessaria)
                Dim dependencias As New BODecisao.InjetorDependencias With {.Solicitante = abertura.Chamado}

                ' It sends the team nowhere: the regulator is asked first, and nothing is written.
                Dim resposta = BODecisao.RegistraDecisao(dependencias, dados)
                Assert.False(resposta.Sucesso)
                Dim pergunta = resposta.Mensagens.Single()
                ' The question carries its confirmation code and can be cancelled.
                Assert.Equal(CInt(eConfirmacoesDecisao.DecisaoSemDespacho), pergunta.CodigoConfirmacao)
                Assert.Equal(SuporteOperacoes.eTipoConfirmacao.Cancelavel, pergunta.TipoConfirmacao)
                Assert.Single(BODecisao.CarregaArray(New FiltroDecisao With {.CodPaciente = abertura.Paciente.CodPaciente}))

                ' Confirmacoes is keyed by the confirmation code and holds whether it was accepted
                ' plus the question's text. The same data is then sent again.
                dados.Confirmacoes.Add(eConfirmacoesDecisao.DecisaoSemDespacho, Tuple.Create(True, pergunta.Mensagem))
                resposta = BODecisao.RegistraDecisao(dependencias, dados)

                Assert.True(resposta.Sucesso, CenarioOperacao.Texto(resposta.Mensagens))
                ' The team's part ends with a Cancelado event on this decision, and the patient is closed.
                equipe.Carrega(equipe.CodEquipe.Value)
                ' The team's latest event is expected to be Cancelado and to point at the new
                ' decision.
                Assert.Equal(CInt(eEventos.Cancelado), equipe.Evento.Evento)
                Assert.Equal(resposta.CodDecisao, equipe.Evento.CodDecisao)
                Dim paciente As New BOPaciente
                paciente.Carrega(abertura.Paciente.CodPaciente.Value)
                Assert.Equal(CInt(eSituacaoPaciente.Finalizado), paciente.Situacao)
            End Sub)
    End Sub

    ''' <summary>A decision copied with SaveAs before it has a code is inserted under a new code.</summary>
    <Fact>
    Public Sub DecisaoCopiadaSemCodigoGanhaCodigoNovo()
        Banco.Inicializa()
        ComChamadoEnviado("Copia",
            Sub(c, equipe, abertura)
                Dim copia As New BODecisao
                Assert.True(copia.Carrega(abertura.Decisao.CodDecisao.Value))
                ' Clearing the code and setting SaveAs makes Salva insert a new row instead of
                ' updating the loaded one.
                copia.CodDecisao = Nothing
                copia.SaveAs = True
                copia.Salva()
                Assert.NotEqual(abertura.Decisao.CodDecisao, copia.CodDecisao)
                ' Two decisions: the one made at opening and the copy.
                Assert.Equal(2, BODecisao.CarregaArray(New FiltroDecisao With {.CodPaciente = abertura.Paciente.CodPaciente}).Length)
            End Sub)
    End Sub

End Class
