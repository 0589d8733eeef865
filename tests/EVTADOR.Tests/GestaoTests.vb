Imports EVTADOR.SAPHGestao
Imports EVTADOR.SAPHUS
Imports SituacaoDispositivo = EVTADOR.SAPHGestao.BOSAPHGestaoDispositivoSituacoes.eDispositivoSituacao

''' <summary>
''' The management app's back end (devices, dashboards, queue history), inter-facility
''' transport, the score export for the viewer, and the lookup caches.
''' </summary>
Public Class GestaoTests

    ''' <summary>
    ''' The call is saved first because the origin place needs its key. The origin is then linked
    ''' back to the call with a second save. The patient is added last, under the call.
    ''' </summary>
    Private Shared Function NovoChamado(sDescricao As String, nMotivo As eMotivo, nCodBairro As Integer, dPrevista As Date?) As BOPaciente
        Dim oChamado As New BOChamado With {.CodUsuario = 1, .Descricao = sDescricao, .HoraInicio = Now, .Motivo = nMotivo, .MotivoRegistrado = nMotivo, .Relacao = 1, .Situacao = eSituacaoChamado.Missao}
        oChamado.Salva()
        Dim oOrigem As New BOLocal With {.CodChamado = oChamado.CodChamado, .CodBairro = nCodBairro, .Endereco = "Rua Gestao", .DatahoraPrevista = dPrevista,
            .EquipesReservadas = False, .LeitoConfirmado = False, .Reagendavel = False, .Retornar = False}
        oOrigem.Salva()
        ' The call is reloaded before CodOrigem is set and it is saved again.
        oChamado.Carrega(oChamado.CodChamado.Value)
        oChamado.CodOrigem = oOrigem.CodLocal
        oChamado.Salva()
        Dim oPaciente As New BOPaciente With {.CodChamado = oChamado.CodChamado, .Nome = "Paciente " & sDescricao, .IdentIgnorada = False, .Ordem = 1, .Sexo = "F", .Situacao = 1, .TipoCliente = 1}
        oPaciente.Salva()
        Return oPaciente
    End Function

    ''' <summary>
    ''' The call is read only to take its origin place as the decision's CodLocal.
    ''' </summary>
    Private Shared Sub NovaDecisao(oPaciente As BOPaciente, nDecisao As Integer)
        Dim oChamado As New BOChamado
        oChamado.Carrega(oPaciente.CodChamado.Value)
        ' Call New ... .Salva() saves a new object without naming a variable.
        Call New BODecisao With {.CodPaciente = oPaciente.CodPaciente, .CodLocal = oChamado.CodOrigem, .CodUsuario = 1, .Datahora = Now, .TipoDecisao = eTipoDecisao.Primeira,
            .Decisao = nDecisao, .Medicalizado = False}.Salva()
    End Sub

    ''' <summary>The device as the app reads it on each request.</summary>
    Private Shared Function Dispositivo(sInstalacao As String) As BOSAPHGestaoAcesso
        ' The device is found by user 60 and installation. The assert fails the test at once if it
        ' is missing.
        Dim oAcesso As New BOSAPHGestaoAcesso
        Assert.True(oAcesso.CarregaAK1(60, sInstalacao))
        Return oAcesso
    End Function

    <Fact>
    Public Sub DispositivoDoGestorAutorizadoNegadoEAutorizadoDeNovo()
        Banco.Inicializa()
        ' The random suffix keeps the installation unique across runs, since the device lookup is
        ' by user and installation.
        Dim sInstalacao As String = "gestao-dispositivo-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim oAcesso As New BOSAPHGestaoAcesso With {.CodUsuario = 60, .Instalacao = sInstalacao, .UltimoLogin = Now}
        oAcesso.Salva()
        ' A second device of the same user, used only by the logout-everywhere check at the end.
        Call New BOSAPHGestaoAcesso With {.CodUsuario = 60, .Instalacao = sInstalacao & "-tablet", .UltimoLogin = Now}.Salva()
        ' A newly saved device is pending.
        Assert.Equal(SituacaoDispositivo.Pendente, Dispositivo(sInstalacao).Situacao)

        ' The integration users (negative codes) may authorize without the right.
        Dim oAutorizador As New BOUsuario With {.CodUsuario = -101}
        ' Each Dispositivo call reloads the device, so every assert reads the stored state rather
        ' than an object in memory.
        Dispositivo(sInstalacao).AutorizarDispositivo(oAutorizador)
        Assert.Equal(SituacaoDispositivo.Autorizado, Dispositivo(sInstalacao).Situacao)
        ' Authorizing a device that is already authorized throws with this message.
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() Dispositivo(sInstalacao).AutorizarDispositivo(oAutorizador))
        Assert.Equal("Dispositivo já se encontra na situação desejada!", ex.Message)
        Dim nPrimeira As Integer = Dispositivo(sInstalacao).CodGestaoAutorizacao.Value
        Dispositivo(sInstalacao).NegarDispositivo(oAutorizador)
        Assert.Equal(SituacaoDispositivo.Negado, Dispositivo(sInstalacao).Situacao)
        ' Denying keeps the same authorization code rather than clearing it.
        Assert.Equal(nPrimeira, Dispositivo(sInstalacao).CodGestaoAutorizacao)
        ' A denied authorization is never reused: authorizing again makes a new one.
        Dispositivo(sInstalacao).AutorizarDispositivo(oAutorizador)
        Assert.NotEqual(nPrimeira, Dispositivo(sInstalacao).CodGestaoAutorizacao)
        Assert.Equal(SituacaoDispositivo.Autorizado, Dispositivo(sInstalacao).Situacao)

        ' Logging the user out everywhere keeps the device that asked for it.
        BOSAPHGestaoAcesso.DeslogaTodosDispositivosUsuario(60, sInstalacao)
        ' The tablet's last login is cleared to no value.
        Assert.False(Dispositivo(sInstalacao & "-tablet").UltimoLogin.HasValue)
        Assert.True(Dispositivo(sInstalacao).UltimoLogin.HasValue)
    End Sub

    <Fact>
    Public Sub PainelContaAtendimentosEDecisoesDaCidade()
        Banco.Inicializa()
        ' A new city with a unique name under state 1, so the dashboards count only this test's
        ' calls.
        Dim oCidade As New BOCidade With {.CodEstado = 1, .Nome = "Cidade Gestao " & Guid.NewGuid().ToString("N").Substring(0, 6), .Ativo = True}
        oCidade.Salva()
        Dim oBairro As New BOBairro With {.CodCidade = oCidade.CodCidade, .Nome = "Centro", .Ativo = True}
        oBairro.Salva()
        ' The dashboards read the history: the calls are moved to the DataWarehouse as the service does.
        For Each nDecisao In {SAPHPBO.Enumeradores.eDecisoes.IntervencaoNecessariaEPossivel, SAPHPBO.Enumeradores.eDecisoes.IntervencaoNaoPertinente, SAPHPBO.Enumeradores.eDecisoes.IntervencaoNecessariaEPossivel}
            Dim oPaciente As BOPaciente = NovoChamado("Gestao painel", eMotivo.Socorro, oBairro.CodBairro.Value, Nothing)
            NovaDecisao(oPaciente, nDecisao)
            ' These variables are handed to Executa; the test checks only its True result.
            Dim dHora As DateTime, nQtd As Integer = 0, nMax As Integer = 1
            ' Each call is closed as Encerrado and moved to the warehouse, which is where the
            ' dashboards read.
            Assert.True(ManagerMigracaoChamadosWorker.Executa(oPaciente.CodChamado.Value, False, eSituacaoChamado.Encerrado, New List(Of Tuple(Of String, EventLogEntryType)), dHora, nQtd, nMax))
        Next

        Dim oFiltro As New FiltroConsultaRelatorio With {.CodCidade = oCidade.CodCidade, .Mes = Today}
        ' The month filter is the current month, so all three calls count.
        Assert.Equal(3, BOConsultaRelatorio.TotalAtendimentos(oFiltro).Single().Quantidade)
        Dim aDecisoes As BOConsultaRelatorio() = BOConsultaRelatorio.ConsultaDecisoes(oFiltro)
        ' Decisions come with the larger count first, and the first row's name is that decision's
        ' text.
        Assert.Equal({2, 1}, aDecisoes.Select(Function(d) d.Quantidade).ToArray())
        Assert.Equal(BODecisoes.Valor2Texto(SAPHPBO.Enumeradores.eDecisoes.IntervencaoNecessariaEPossivel), aDecisoes(0).Nome)
        oFiltro.Mes = Today.AddMonths(-2)
        ' Two months back the city has no calls. A single row with zero still comes back rather
        ' than an empty result.
        Assert.Equal(0, BOConsultaRelatorio.TotalAtendimentos(oFiltro).Single().Quantidade)
    End Sub

    <Fact>
    Public Sub TransporteEntreUnidadesGuardaAHoraPrevista()
        Banco.Inicializa()
        ' The planned time is tomorrow at 08:00, taken by the origin place.
        Dim dPrevista As Date = Today.AddDays(1).AddHours(8)
        Dim oPaciente As BOPaciente = NovoChamado("Gestao transporte", eMotivo.Transporte, 1, dPrevista)
        Dim nCod As Integer = oPaciente.CodChamado.Value
        Dim oFiltro As New BOTransporteInformacao.FiltroPesquisa With {.CodChamado = nCod}
        Dim oResposta = BOTransporteInformacao.AtualizaInformacoes(oFiltro)
        ' One transport call gives one updated row and a marker for calls.
        Assert.Equal(1, oResposta.Atualizados)
        Assert.True(oResposta.MaxTSChamado.HasValue)
        ' The stored DATAHORA is the origin's planned time.
        Assert.Equal(dPrevista, CDate(DBControl.CarregaDT("SELECT DATAHORA FROM TRANSPORTES_INFORMACOES WHERE COD_CHAMADO = " & nCod, Nothing).Rows(0)(0)))

        ' The markers of the answer leave out what did not change since.
        oFiltro.MaxTSChamado = oResposta.MaxTSChamado
        oFiltro.MaxTSlocal = oResposta.MaxTSlocal
        ' With both markers from the last answer, a search finds nothing unchanged since then.
        Assert.Empty(BOTransporteInformacao.PesquisaInformacoes(oFiltro))

        ' A call that is not a transport has none.
        Dim oSocorro As BOPaciente = NovoChamado("Gestao socorro", eMotivo.Socorro, 1, dPrevista)
        ' A rescue call updates no transport row.
        Assert.Equal(0, BOTransporteInformacao.AtualizaInformacoes(New BOTransporteInformacao.FiltroPesquisa With {.CodChamado = oSocorro.CodChamado}).Atualizados)
        BOTransporteInformacao.Remove(nCod)
        ' After Remove, the call has no row.
        Assert.Equal(0, DBControl.CarregaDT("SELECT DATAHORA FROM TRANSPORTES_INFORMACOES WHERE COD_CHAMADO = " & nCod, Nothing).Rows.Count)
    End Sub

    <Fact>
    Public Sub EscoreDoPacienteExportaSinaisVitaisEDescricao()
        Banco.Inicializa()
        Dim oPaciente As BOPaciente = NovoChamado("Gestao escore", eMotivo.Socorro, 1, Nothing)
        ' The vital-signs assessment is five minutes older than the descriptive one.
        Dim oSinais As New BOAvaliacao With {.CodPaciente = oPaciente.CodPaciente, .CodUsuario = 1, .Datahora = Now.AddMinutes(-5), .Tipo = SAPHPBO.Enumeradores.BoletimAPH.eAvaliacaoTipo.SinaisVitais}
        oSinais.Salva()
        Call New BOAvaliacaoItem With {.CodAvaliacao = oSinais.CodAvaliacao, .CodQuestao = SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.FC_FrequenciaCardiaca, .ValorInt = 88}.Salva()
        Call New BOAvaliacaoItem With {.CodAvaliacao = oSinais.CodAvaliacao, .CodQuestao = SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.TAX_TemperaturaAxilar, .ValorDecimal = 36.5D}.Salva()
        Dim oDescricao As New BOAvaliacao With {.CodPaciente = oPaciente.CodPaciente, .CodUsuario = 1, .Datahora = Now, .Tipo = SAPHPBO.Enumeradores.BoletimAPH.eAvaliacaoTipo.Inicial}
        oDescricao.Salva()
        Call New BOAvaliacaoItem With {.CodAvaliacao = oDescricao.CodAvaliacao, .CodQuestao = SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.Observacao, .ValorTexto = "Consciente Gestao"}.Salva()

        ' One score per assessment. The vital-signs assessment comes first in the list.
        Dim lEscores As List(Of EscoreUS) = EscoreUS.CarregaList(oPaciente.CodPaciente.Value)
        Assert.Equal(2, lEscores.Count)
        Assert.True(lEscores(0).PossuiSinaisVitais())
        Assert.Equal(88, lEscores(0).Fc)
        ' The decimal 36.5 is read back as a float.
        Assert.Equal(36.5F, lEscores(0).Tax)
        ' No Glasgow item was saved, so Glasgow has no value.
        Assert.False(lEscores(0).Glasgow.HasValue)
        Assert.False(lEscores(1).PossuiSinaisVitais())
        Assert.Equal("Consciente Gestao", lEscores(1).Descricao)
        ' The viewer gets nothing without valid credentials.
        Assert.Null(EscoreUS.CarregaDTViewer("visitante.gestao", "errada", oPaciente.CodPaciente.Value))
    End Sub

    <Fact>
    Public Sub CachesAchamCidadeEEstadoERenovam()
        Banco.Inicializa()
        Dim oCidades As New Cache.CacheEstaticoCidade, oEstados As New Cache.CacheEstaticoEstado
        ' City 1 and state 1 are expected in the database before any test adds data.
        Assert.Equal("Recife", oCidades(1).Nome)
        Assert.Equal("PE", oEstados(1).Uf)
        Dim oNova As New BOCidade With {.CodEstado = 1, .Nome = "Olinda Gestao " & Guid.NewGuid().ToString("N").Substring(0, 6), .Ativo = True}
        oNova.Salva()
        ' The cache was filled before the new city existed. Its indexer returns Nothing for the
        ' unknown key until Renova reloads it.
        Assert.Null(oCidades(oNova.CodCidade.Value))
        oCidades.Renova()
        Assert.Equal(oNova.Nome, oCidades(oNova.CodCidade.Value).Nome)
    End Sub

    <Fact>
    Public Sub FilaDoSOSDaOHorarioMaisRecenteEModuloDeGestaoInstalado()
        Banco.Inicializa()
        ' Random.Next excludes its upper bound, so the queue is 6000 to 6998.
        Dim nFila As Integer = New Random().Next(6000, 6999)
        ' The hours are saved out of order, so the most recent (11h) is not the last saved.
        For Each dHora In {Today.AddHours(9), Today.AddHours(11), Today.AddHours(10)}
            Call New SOSGestao.BOSOSFilaHistorico With {.Fila = nFila, .Intervalo = 15, .Datahora = dHora, .Media = 2.5D}.Salva()
        Next
        Assert.Equal(Today.AddHours(11), SOSGestao.BOSOSFilaHistorico.HorarioMaisRecente(New SOSGestao.FiltroSOSFilaHistorico With {.Fila = nFila}).Value)
        ' The queue 1000 above has no history, so the result is Nothing rather than a date.
        Assert.Null(SOSGestao.BOSOSFilaHistorico.HorarioMaisRecente(New SOSGestao.FiltroSOSFilaHistorico With {.Fila = nFila + 1000}))
        Assert.True(BOSAPHGestao.ModuloSAPHGestaoInstalado)
    End Sub

    <Fact>
    Public Sub RemocaoDosVinculosDoGestorSemFiltroEhRecusada()
        Banco.Inicializa()
        ' An empty filter is refused rather than removing every link.
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() BOSAPHGestaoUsuarioCidade.Remove(New FiltroSAPHGestaoUsuarioCidade))
        Assert.Equal("Remoção sem filtro não permitida.", ex.Message)
    End Sub

End Class
