Imports SAPHPBO.Enumeradores

''' <summary>
''' The automatic regulation of a call from its cause (RegrasRegulacaoAutomatica, as
''' BODecisao.VerificaRegOuFluxoAutomatica joins it) and the team/vehicle rules of parameters 128
''' and 129 (Parametro128, Parametro129, as BOEquipe.Salva applies them).
''' </summary>
Public Class RegrasOperacaoTests

    <Fact>
    Public Sub FatoCausadorRegulaADecisaoAutomaticamente()
        Banco.Inicializa()
        Dim motivo As New BOMotivoManterRegulacao With {.Nome = "Regras Aguarda vaga"}
        motivo.Salva()
        Dim tipoSocorro = CenarioOperacao.NovoTipoSocorro("Regras Dor torácica")
        Dim completo As New BOFatoCausador With {.Nome = "Regras Dor no peito", .Fluxo = eServicoFluxo.RegulacaoAutomatica, .Gravidade = 2, .CodTS = tipoSocorro.CodTs, .CodMotivoManterRegulacao = motivo.CodMotMReg}
        completo.Salva()
        ' Without an aid type of its own, the default of the reception parameter stands in.
        Dim semTipo As New BOFatoCausador With {.Nome = "Regras Mal-estar", .Fluxo = eServicoFluxo.RegulacaoAutomatica, .Gravidade = 4, .CodMotivoManterRegulacao = motivo.CodMotMReg}
        semTipo.Salva()
        ' The diagnosis switches, and the reception parameter's positional defaults (aid type;CID-10;transport type;transport reason).
        Dim desfaz = {DefineParametro(eParametros.DiagPrimeiraDecisao, eTiposValorParametro.Bit, True), DefineParametro(eParametros.DiagTransportes, eTiposValorParametro.Bit, False),
                      DefineParametro(eParametros.RecepcaoComRegulacaoInformacoes, eTiposValorParametro.Texto, tipoSocorro.CodTs.Value.ToString() & ";0")}
        Try
            Dim decisao As New BODecisao
            Assert.True(decisao.VerificaRegOuFluxoAutomatica(eMotivo.Socorro, completo.CodFato.Value, eServicoFluxo.RegulacaoAutomatica))
            Assert.Equal((2, tipoSocorro.CodTs, motivo.CodMotMReg), (decisao.Gravidade.Value, decisao.CodTs, decisao.CodMotivoManterRegulacao))
            Assert.Null(decisao.CodCid10)

            decisao = New BODecisao
            Assert.True(decisao.VerificaRegOuFluxoAutomatica(eMotivo.Socorro, semTipo.CodFato.Value, eServicoFluxo.RegulacaoAutomatica))
            Assert.Equal((4, tipoSocorro.CodTs), (decisao.Gravidade.Value, decisao.CodTs))

            ' A transport needs the cause's transport type and reason: the rules are not met and the
            ' automatic flow fills nothing.
            decisao = New BODecisao
            Assert.False(decisao.VerificaRegOuFluxoAutomatica(eMotivo.Transporte, completo.CodFato.Value, eServicoFluxo.RegulacaoAutomatica))
            Assert.Null(decisao.Gravidade)
        Finally
            For Each d In desfaz
                d()
            Next
        End Try
    End Sub

    <Fact>
    Public Sub VeiculoDeOutroTipoOuCidadeNaoEntraNaEquipe()
        Banco.Inicializa()
        Dim c = CenarioOperacao.Novo("Regras")
        Dim equipe = c.NovaEquipe("Regras USA", String.Empty)
        ' The rule of vehicle types is not switched on while a team breaks it.
        Dim p128 As New BOParametro
        p128.CarregaAK1(eParametros.EquipeConsistirTipoVeiculo)
        p128.ValorBit = True
        Assert.Contains("Regras USA", Assert.Throws(Of ApplicationException)(Sub() p128.Salva()).Message)
        Try
            DefineRegra(eParametros.EquipeConsistirTipoVeiculo, True)
            Dim ex = Assert.Throws(Of ApplicationException)(Sub() equipe.Salva())
            Assert.Equal("Não é possível registrar o veículo com um tipo incompatível com o tipo da equipe Regras USA.", ex.Message)
            Dim compativel As New BOTipoVeiculoTipoEquipe With {.CodTipoVeiculo = equipe.Veiculo.CodTipoVeiculo, .CodTipoEquipe = equipe.CodTipoEquipe}
            compativel.Salva()
            equipe.Salva()

            ' With parameter 129 the team's vehicle stays in the city of the team's base.
            DefineRegra(eParametros.EquipeConsistirCidadeVeiculo, True)
            Dim outraCidade As New BOCidade With {.CodEstado = c.Bairro.Cidade.CodEstado, .Nome = "Regras Outra cidade", .Ativo = True}
            outraCidade.Salva()
            Dim veiculo = equipe.Veiculo
            veiculo.CodCidade = outraCidade.CodCidade
            ex = Assert.Throws(Of ApplicationException)(Sub() veiculo.Salva())
            Assert.Equal("Não é possível registrar o veículo em cidade diferente da base da equipe Regras USA.", ex.Message)
        Finally
            DefineRegra(eParametros.EquipeConsistirTipoVeiculo, False)
            DefineRegra(eParametros.EquipeConsistirCidadeVeiculo, False)
        End Try
    End Sub

End Class
