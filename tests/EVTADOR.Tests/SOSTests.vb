Imports EVTADOR.SOSDaldaren

''' <summary>
''' The SOS member app: a panic call becomes a call, the member follows it, and answers the
''' satisfaction survey.
''' </summary>
Public Class SOSTests

    ''' <summary>
    ''' Builds and saves a panic call. Its Chave1 is the phone key from ChaveTelefone, which is the
    ''' key CarregaLigacaoMaisRecente searches by. Its Carteira matches the one BuscaChamadoAberto
    ''' is given.
    ''' </summary>
    Private Shared Function NovaLigacao(sTelefone As String, sIdentificador As String) As BOSOSLigacao
        Dim oLigacao As New BOSOSLigacao With {.Chave1 = BOSOSUtil.ChaveTelefone(sTelefone), .Chave2 = "", .Telefone1 = sTelefone, .FcmRegistration = "fcm-" & sIdentificador,
            .Identificador = sIdentificador, .Nome = "Membro SOS", .Carteira = "0054", .Logradouro = "Rua do SOS", .Numeral = "54", .Bairro = "Boa Viagem", .Cidade = "Recife",
            .UF = "PE", .Sistema = 1, .Latitude = -8.1, .Longitude = -34.9, .OutraPessoa = False}
        oLigacao.Salva()
        Return oLigacao
    End Function

    ''' <summary>
    ''' Saves an active satisfaction question. Its Ordem is what Ordena sorts the consolidated
    ''' results by in the first test.
    ''' </summary>
    Private Shared Function Questao(sNome As String, nOrdem As Integer) As BOSOSSatisfacaoQuestao
        Dim oQuestao As New BOSOSSatisfacaoQuestao With {.Nome = sNome, .Ordem = nOrdem, .Ativo = True}
        oQuestao.Salva()
        Return oQuestao
    End Function

    ''' <summary>Takes the test's questions out of the active set again, so other surveys don't need them.</summary>
    Private Shared Sub Desativa(ParamArray aQuestoes As BOSOSSatisfacaoQuestao())
        For Each oQuestao In aQuestoes
            ' Each question is reloaded by its code before Ativo is cleared and it is saved. The
            ' Finally blocks call this so the questions leave the active set even when an
            ' assertion fails, since SalvaComItens demands an answer for each active question.
            oQuestao.Carrega(oQuestao.CodSatisfacaoQuestao.Value)
            oQuestao.Ativo = False
            oQuestao.Salva()
        Next
    End Sub

    <Fact>
    Public Sub LigacaoDoPanicoViraChamadoAcompanhadoEAvaliado()
        Banco.Inicializa()
        ' A random identifier and phone number give each run its own rows. The latest-call lookup
        ' and the per-identifier queries then see only this run's data.
        Dim sIdentificador As String = "sos-membro-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim sTelefone As String = "819" & New Random().Next(1000, 9999) & "5454"
        Dim oLigacao As BOSOSLigacao = NovaLigacao(sTelefone, sIdentificador)
        ' The member corrects the address before the call is answered.
        oLigacao.Numeral = "55"
        ' Saving again updates the same record: the lookup below finds the same CodSosLigacao with
        ' the corrected numeral.
        oLigacao.Salva()

        ' The operator answers the phone: the latest panic call of its number is taken and completed.
        Dim oMaisRecente As BOSOSLigacao = BOSOSLigacao.CarregaLigacaoMaisRecente(BOSOSUtil.ChaveTelefone(sTelefone))
        Assert.Equal(oLigacao.CodSosLigacao, oMaisRecente.CodSosLigacao)
        Assert.Equal("55", oMaisRecente.Numeral)
        ' The completed call is built from the loaded panic call. Insere gives it the
        ' CodSosLigacaoCompletada that the SOS call row then ties to the new call and identifier.
        Dim oCompletada As New BOSOSLigacaoCompletada(oMaisRecente)
        oCompletada.Insere()
        Dim oChamado As New BOChamado With {.CodUsuario = 1, .Descricao = "Chamado SOS", .HoraInicio = Now, .Motivo = 1, .MotivoRegistrado = 1, .Relacao = 1, .Situacao = eSituacaoChamado.Missao}
        oChamado.Salva()
        Call New BOPaciente With {.CodChamado = oChamado.CodChamado, .Nome = "Membro SOS", .IdentIgnorada = False, .Ordem = 1, .Sexo = "F", .Situacao = 1, .TipoCliente = 1}.Salva()
        Call New BOSOSChamado With {.CodChamado = oChamado.CodChamado, .CodSosLigacaoCompletada = oCompletada.CodSosLigacaoCompletada, .Identificador = sIdentificador}.Salva()

        ' The member follows the open call; once it is closed, it waits for the survey.
        Assert.Equal(oChamado.CodChamado, BOSOSChamado.BuscaChamadoAberto(sIdentificador, "0054"))
        Assert.Empty(BOSOSAvaliacao.Consulta(New FiltroSOSAvaliacao With {.Identificador = sIdentificador, .SemPesquisaSatisfacao = True}))
        ' The call is reloaded before its situation changes to Encerrado. After that it is no
        ' longer open, and it appears once among the closed calls without a survey.
        oChamado.Carrega(oChamado.CodChamado.Value)
        oChamado.Situacao = eSituacaoChamado.Encerrado
        oChamado.Salva()
        Assert.Null(BOSOSChamado.BuscaChamadoAberto(sIdentificador, "0054"))
        Assert.Equal(oChamado.CodChamado.Value, BOSOSAvaliacao.Consulta(New FiltroSOSAvaliacao With {.Identificador = sIdentificador, .SemPesquisaSatisfacao = True}).Single().CodChamado)

        ' The questions are created with Ordem 2 and 1, the reverse of the order the consolidated
        ' results must list them in.
        Dim oAtendimento As BOSOSSatisfacaoQuestao = Questao("Atendimento SOS", 2), oTempo As BOSOSSatisfacaoQuestao = Questao("Tempo SOS", 1)
        Try
            Dim oResposta As New BOSOSSatisfacaoResposta With {.CodChamado = oChamado.CodChamado, .Comentario = "Muito bom SOS", .Datahora = Now}
            ' One item is given per active question. Once saved, the call drops out of the calls
            ' awaiting the survey.
            oResposta.SalvaComItens(New List(Of BOSOSSatisfacaoRespostaItem) From {
                New BOSOSSatisfacaoRespostaItem With {.CodSatisfacaoQuestao = oAtendimento.CodSatisfacaoQuestao, .Valor = 5},
                New BOSOSSatisfacaoRespostaItem With {.CodSatisfacaoQuestao = oTempo.CodSatisfacaoQuestao, .Valor = 4}})
            Assert.Empty(BOSOSAvaliacao.Consulta(New FiltroSOSAvaliacao With {.Identificador = sIdentificador, .SemPesquisaSatisfacao = True}))

            Dim oFiltro As New FiltroSOSConsultaPesquisaSatisfacao With {.Inicio = Today, .Fim = Today.AddDays(1), .CodChamado = oChamado.CodChamado}
            ' Ordena puts Tempo SOS, with order 1, first. Its Media is 4 from its single answer,
            ' and V5 counts the one answer of 5 given to Atendimento SOS.
            Dim lConsolidado = BOSOSConsultaSatisfacaoConsolidado.Ordena(BOSOSConsultaSatisfacaoConsolidado.Consulta(oFiltro))
            Assert.Equal({"Tempo SOS", "Atendimento SOS"}, lConsolidado.Select(Function(c) c.NomeQuestao).ToArray())
            Assert.Equal(4D, lConsolidado(0).Media)
            Assert.Equal(1, lConsolidado(1).V5)
            Assert.Equal({4, 5}, BOSOSConsultaSatisfacaoItem.Consulta(oFiltro).Select(Function(i) i.Valor.Value).OrderBy(Function(v) v).ToArray())
            Assert.Equal("Muito bom SOS", BOSOSConsultaSatisfacaoComentario.Consulta(oFiltro).Single().Comentario)
        Finally
            Desativa(oAtendimento, oTempo)
        End Try
    End Sub

    <Fact>
    Public Sub PesquisaRecusaRespostasQueNaoFechamAsQuestoesAtivas()
        Banco.Inicializa()
        Dim oUma As BOSOSSatisfacaoQuestao = Questao("Limpeza SOS", 3), oOutra As BOSOSSatisfacaoQuestao = Questao("Cortesia SOS", 4)
        Try
            ' The response is never saved in this test, so a call code that matches no call is
            ' enough.
            Dim oResposta As New BOSOSSatisfacaoResposta With {.CodChamado = -54, .Comentario = "", .Datahora = Now}
            ' One answer while two questions are active leaves an active question unanswered.
            Dim ex = Assert.Throws(Of ApplicationException)(Sub() oResposta.SalvaComItens(New List(Of BOSOSSatisfacaoRespostaItem) From {
                New BOSOSSatisfacaoRespostaItem With {.CodSatisfacaoQuestao = oUma.CodSatisfacaoQuestao, .Valor = 3}}))
            Assert.Equal("Questões ativas sem resposta!", ex.Message)
            ' Two answers to the same question give the right count but a duplicate, which gets
            ' its own message.
            ex = Assert.Throws(Of ApplicationException)(Sub() oResposta.SalvaComItens(New List(Of BOSOSSatisfacaoRespostaItem) From {
                New BOSOSSatisfacaoRespostaItem With {.CodSatisfacaoQuestao = oUma.CodSatisfacaoQuestao, .Valor = 3},
                New BOSOSSatisfacaoRespostaItem With {.CodSatisfacaoQuestao = oUma.CodSatisfacaoQuestao, .Valor = 2}}))
            Assert.Equal("Questão inexistente, duplicada ou inativa!", ex.Message)
            ' Neither failed attempt gave the response a code.
            Assert.False(oResposta.CodSatisfacaoResposta.HasValue)
            ' Questions changed: the app's list of questions is marked as updated.
            Assert.True(BOSOSAtualizacao.PegaUltimaAtualizacao(BOSOSAtualizacao.eSOSTipoAtualizacao.SatisfacaoQuestoes) > Now.AddMinutes(-5))
        Finally
            Desativa(oUma, oOutra)
        End Try
    End Sub

    <Fact>
    Public Sub LigacaoNaoUtilizadaExpiraAvulsaEArquivadaECidadesFavoritasSaoGravadas()
        Banco.Inicializa()
        ' ChaveTelefone keeps the last nine digits: of the eleven digits here, the two of the area
        ' code are dropped.
        Assert.Equal("987654321", BOSOSUtil.ChaveTelefone("(11) 98765-4321"))
        Dim sIdentificador As String = "sos-membro-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim oVelha As BOSOSLigacao = NovaLigacao("81944440054", sIdentificador)
        ' Back-dating the panic call by two hours makes it old enough for
        ' RemoveLigacoesNaoUtilizadas to delete it, as no completed call was made from it.
        DBControl.ExecuteSQL("UPDATE SOS_LIGACOES SET DATAHORA = DATEADD(hour, -2, GETDATE()) WHERE COD_SOS_LIGACAO = " & oVelha.CodSosLigacao.Value, eDatabases.Producao)
        BOSOSLigacao.RemoveLigacoesNaoUtilizadas()
        Assert.False(New BOSOSLigacao().Carrega(oVelha.CodSosLigacao.Value))

        ' A panic call completed a day ago that never became a call is archived in the DataWarehouse.
        NovaLigacao("81944440055", sIdentificador)
        Dim oAvulsa As New BOSOSLigacaoCompletada(BOSOSLigacao.CarregaLigacaoMaisRecente(BOSOSUtil.ChaveTelefone("81944440055")))
        oAvulsa.Insere()
        ' Back-dated by 25 hours, the completed call qualifies for
        ' MigraSOSLigacoesCompletadasSemChamado. The migration removes it from production and
        ' writes it to the DataWarehouse under the same code.
        DBControl.ExecuteSQL("UPDATE SOS_LIGACOES_COMPLETADAS SET DATAHORA = DATEADD(hour, -25, GETDATE()) WHERE COD_SOS_LIGACAO_COMPLETADA = " & oAvulsa.CodSosLigacaoCompletada.Value, eDatabases.Producao)
        BOSOSLigacaoCompletada.MigraSOSLigacoesCompletadasSemChamado(New MigracaoTests.Mestre)
        Assert.False(New BOSOSLigacaoCompletada().Carrega(oAvulsa.CodSosLigacaoCompletada.Value))
        Assert.True(New BOSOSLigacaoCompletada With {.CurrentDB = eDatabases.DataWarehouse}.Carrega(oAvulsa.CodSosLigacaoCompletada.Value))

        ' The current favourites are kept and saved back in Finally, so the test leaves the shared
        ' list as it found it.
        Dim lAntes As List(Of Integer) = BOSOSFavoritoCidade.CarregaLista()
        Try
            BOSOSFavoritoCidade.SalvaLista(New List(Of Integer) From {1})
            Assert.Equal({1}, BOSOSFavoritoCidade.CarregaLista().ToArray())
            ' Saving the favourites also marks the app's city list as updated.
            Assert.True(BOSOSAtualizacao.PegaUltimaAtualizacao(BOSOSAtualizacao.eSOSTipoAtualizacao.Cidades) > Now.AddMinutes(-5))
        Finally
            BOSOSFavoritoCidade.SalvaLista(lAntes)
        End Try
    End Sub

End Class
