Imports SAPHPBO.Enumeradores

''' <summary>
''' E19: the dispatch events of a team (BOEvento.FabricaDeEventos), the push that tells the crew's
''' phone, and the phone's confirmation (BOEvento.ConfirmaEvento).
''' </summary>
Public Class EventosTests

    <Fact>
    Public Sub DeslocarGravaOEventoDaEquipeEAvisaOCelular()
        Banco.Inicializa()
        Dim c = CenarioOperacao.Novo("E19", eDireitos.AberturaChamadoSocorro)
        Dim token = Guid.NewGuid().ToString("N")
        Dim equipe = c.NovaEquipe("E19 USB", token)
        Dim tipoSocorro = CenarioOperacao.NovoTipoSocorro("E19 Trauma")
        Dim anterior = CenarioOperacao.Parametro(eParametros.PacienteExistenteSocorro, True)
        Try
            CenarioOperacao.CelularesNoStandIn()

            Dim dados = c.AbreChamadoComEquipe("Luiz E19", equipe, tipoSocorro)

            equipe.Carrega(equipe.CodEquipe.Value)
            Assert.Null(equipe.CodEventoSelecao)
            Dim deslocar As New BOEvento
            Assert.True(deslocar.Carrega(equipe.CodEvento.Value))
            Assert.Equal(CInt(eEventos.Deslocar), deslocar.Evento)
            Assert.Equal(dados.Decisao.CodDecisao, deslocar.CodDecisao)
            Dim chamado As New BOChamado
            chamado.Carrega(dados.Chamado.CodChamado.Value)
            Assert.Equal(CInt(eSituacaoChamado.Missao), chamado.Situacao)
            Assert.Single(CenarioOperacao.MensagensDoCelular(token))

            ' The crew's phone confirms it got the event.
            deslocar.DatahoraRecebimentoSmartphone = Date.Now
            deslocar.SucessoEnvioSmartphone = True
            deslocar.ConfirmaEvento()
            Dim confirmado As New BOEvento
            confirmado.Carrega(deslocar.CodEvento.Value)
            Assert.True(confirmado.SucessoEnvioSmartphone)
            Assert.True(confirmado.DatahoraRecebimentoSmartphone.HasValue)
        Finally
            CenarioOperacao.Parametro(eParametros.PacienteExistenteSocorro, anterior)
        End Try
    End Sub

End Class
