Imports SAPHPBO.Enumeradores

''' <summary>
''' The dispatch events of a team (BOEvento.FabricaDeEventos), the push that tells the crew's
''' phone, and the phone's confirmation (BOEvento.ConfirmaEvento).
''' </summary>
Public Class EventosTests

    <Fact>
    Public Sub DeslocarGravaOEventoDaEquipeEAvisaOCelular()
        Banco.Inicializa()
        Dim c = CenarioOperacao.Novo("Eventos", eDireitos.AberturaChamadoSocorro)
        ' The random token ties the phone messages counted below to this test's team alone.
        Dim token = Guid.NewGuid().ToString("N")
        Dim equipe = c.NovaEquipe("Eventos USB", token)
        Dim tipoSocorro = CenarioOperacao.NovoTipoSocorro("Eventos Trauma")
        ' DefineParametro returns an action that restores the parameter, and the Finally calls it
        ' even when an assertion fails.
        Dim desfaz = DefineParametro(eParametros.PacienteExistenteSocorro, eTiposValorParametro.Bit, True)
        Try
            CenarioOperacao.CelularesNoStandIn()

            ' AbreChamadoComEquipe opens the call and decides on this team, which is what creates
            ' the Deslocar event checked below.
            Dim dados = c.AbreChamadoComEquipe("Luiz Eventos", equipe, tipoSocorro)

            equipe.Carrega(equipe.CodEquipe.Value)
            ' Dispatching clears the selection lock, and the team's current event becomes a
            ' Deslocar tied to the call's decision.
            Assert.Null(equipe.CodEventoSelecao)
            Dim deslocar As New BOEvento
            Assert.True(deslocar.Carrega(equipe.CodEvento.Value))
            Assert.Equal(CInt(eEventos.Deslocar), deslocar.Evento)
            Assert.Equal(dados.Decisao.CodDecisao, deslocar.CodDecisao)
            Dim chamado As New BOChamado
            chamado.Carrega(dados.Chamado.CodChamado.Value)
            Assert.Equal(CInt(eSituacaoChamado.Missao), chamado.Situacao)
            ' Exactly one message reached the phone with this token.
            Assert.Single(CenarioOperacao.MensagensDoCelular(token))

            ' The crew's phone confirms it got the event.
            deslocar.DatahoraRecebimentoSmartphone = Date.Now
            deslocar.SucessoEnvioSmartphone = True
            ' ConfirmaEvento writes the phone's receipt time and success flag, and a fresh Carrega
            ' shows that both were stored.
            deslocar.ConfirmaEvento()
            Dim confirmado As New BOEvento
            confirmado.Carrega(deslocar.CodEvento.Value)
            Assert.True(confirmado.SucessoEnvioSmartphone)
            Assert.True(confirmado.DatahoraRecebimentoSmartphone.HasValue)
        Finally
            desfaz()
        End Try
    End Sub

    <Fact>
    Public Sub FabricaRecusaEventoForaDaMissaoEOQueOCelularMandaAdiantado()
        Banco.Inicializa()
        Dim c = CenarioOperacao.Novo("Fabrica", eDireitos.AberturaChamadoSocorro)
        Dim equipe = c.NovaEquipe("Fabrica USB", String.Empty)
        Dim outra = c.NovaEquipe("Fabrica USA", String.Empty)
        Dim desfaz = DefineParametro(eParametros.PacienteExistenteSocorro, eTiposValorParametro.Bit, True)
        Try
            Dim dados = c.AbreChamadoComEquipe("Rita Fabrica", equipe, CenarioOperacao.NovoTipoSocorro("Fabrica Trauma"))

            ' A team nobody selected is not sent.
            Dim ex = Assert.Throws(Of ApplicationException)(Function() New BOEvento.FabricaDeEventos().CriaDeslocar(dados.Chamado, outra, dados.Decisao, c.Usuario.CodUsuario.Value, eOrigensEventos.SAPHCliente))
            Assert.Equal("A equipe não está mais selecionada ou foi utilizada recentemente para outro chamado.", ex.Message)
            ' A team on a mission takes no event of the ones outside a mission.
            ex = Assert.Throws(Of ApplicationException)(Function() New BOEvento.FabricaDeEventos().Cria(Nothing, equipe, c.Usuario.CodUsuario, eOrigensEventos.SAPHCliente, eEventos.Disponivel))
            Assert.StartsWith("Não é possível criar Eventos Fora de Missão com a Equipe Em Missão", ex.Message)

            ' The phone's clock ahead of the server's is refused, and the refusal is recorded as an occurrence of the team.
            Dim retorno = New BOEvento.FabricaDeEventos().Cria(Nothing, equipe, -2, eOrigensEventos.SAPHMovel, eEventos.Deslocando, DataHoraExt:=Date.Now.AddMinutes(10))
            Assert.Equal(SAPHPBO.eRetornoFabrica.Falha, retorno.retorno)
            ' The refusal is stored as the team's only Ocorrencia event, and its text carries the
            ' same reason.
            Dim ocorrencia = BOEvento.CarregaArray(New FiltroEvento With {.CodEquipe = equipe.CodEquipe, .Evento = eEventos.Ocorrencia}).Single()
            Assert.StartsWith(ML.Valor("fabricadeeventos.msg.001"), retorno.msg)
            Assert.Contains("rejeitado pelo seguinte erro: " & ML.Valor("fabricadeeventos.msg.001"), ocorrencia.Descricao)
            equipe.Carrega(equipe.CodEquipe.Value)
            ' The refused event leaves the team's current event at Deslocar.
            Assert.Equal(CInt(eEventos.Deslocar), equipe.Evento.Evento)
        Finally
            desfaz()
        End Try
    End Sub

    <Fact>
    Public Sub CienteSemNumeroDoEventoEGravado()
        Banco.Inicializa()
        Dim c = CenarioOperacao.Novo("Ciente", eDireitos.AberturaChamadoSocorro)
        Dim equipe = c.NovaEquipe("Ciente USB", String.Empty)
        Dim desfaz = DefineParametro(eParametros.PacienteExistenteSocorro, eTiposValorParametro.Bit, True)
        Try
            c.AbreChamadoComEquipe("Caio Ciente", equipe, CenarioOperacao.NovoTipoSocorro("Ciente Trauma"))

            ' The crew acknowledges with a text that names no event.
            Dim retorno = New BOEvento.FabricaDeEventos().Cria(Nothing, equipe, c.Usuario.CodUsuario, eOrigensEventos.SAPHMovel, eEventos.Ciente, Descricao:="Ciente da missão")

            Assert.Equal(SAPHPBO.eRetornoFabrica.Gravou, retorno.retorno)
            equipe.Carrega(equipe.CodEquipe.Value)
            Assert.Equal(CInt(eEventos.Ciente), equipe.Evento.Evento)
        Finally
            desfaz()
        End Try
    End Sub

    <Fact>
    Public Sub DecisoesDosEventosDaEquipeDeixamDeForaOEventoSemDecisao()
        Banco.Inicializa()
        ' A six-character suffix keeps the team name apart from those of other runs.
        Dim equipe = EquipesTests.NovaEquipe("Ev Decisao " & Guid.NewGuid().ToString("N").Substring(0, 6))
        ' CType makes the array Integer? so that Nothing stays no decision; with plain {Nothing,
        ' 97301} the array would be Integer, and Nothing would turn into decision 0.
        For Each nDecisao In {Nothing, CType(97301, Integer?)}
            Dim oEvento As New BOEvento With {.CodEquipe = equipe.CodEquipe, .CodUsuario = 5001, .Datahora = Date.Now, .Evento = eEventos.NoLocal, .CodDecisao = nDecisao}
            oEvento.Salva()
        Next
        ' Only the event that has a decision yields a code.
        Assert.Equal({97301}, BOEvento.CarregaArrayCodDecisao(New FiltroEvento With {.CodEquipe = equipe.CodEquipe}))
    End Sub

    <Fact>
    Public Sub IndicadoresDeHojeContamOsEventosDoDiaPorTipoDeEquipe()
        Banco.Inicializa()
        DBControl.ExecuteSQL("INSERT INTO TIPOS_EQUIPES (COD_TIPO_EQUIPE, NOME) VALUES (974001, 'Indicadores USB')", eDatabases.DataWarehouse)
        DBControl.ExecuteSQL("INSERT INTO EQUIPES (COD_EQUIPE, COD_TIPO_EQUIPE, NOME) VALUES (974001, 974001, 'Indicadores Equipe')", eDatabases.DataWarehouse)
        ' Both events carry the same type for the same team, one stamped now and one a day
        ' earlier, both written to the DataWarehouse with fixed codes.
        DBControl.ExecuteSQL("INSERT INTO EVENTOS (COD_EVENTO, COD_EQUIPE, DATAHORA, EVENTO) VALUES (974001, 974001, GETDATE(), 4)", eDatabases.DataWarehouse)
        DBControl.ExecuteSQL("INSERT INTO EVENTOS (COD_EVENTO, COD_EQUIPE, DATAHORA, EVENTO) VALUES (974002, 974001, DATEADD(day, -1, GETDATE()), 4)", eDatabases.DataWarehouse)
        ' Status 0 is today: yesterday's event stays out.
        Dim dt = BOEvento.ConsultaIndicadores(0, New FiltroEquipe)
        ' The row for the team type counts 1 in EQUIPES, because only today's event counts.
        Assert.Equal(1, dt.Select("TIPO = 'Indicadores USB'").Single()("EQUIPES"))
    End Sub

End Class
