Imports SAPHPBO.Enumeradores

''' <summary>
''' What a team in the field starts from its phone: a call opened for it
''' (GeradorChamadoEquipe.AbreSolicitacaoEquipe) and its decision on the patient
''' (GeradorDecisaoEquipe.RegistraDecisao), both recorded under the SAPHMovel user (-2).
''' </summary>
Public Class EquipeCampoTests

    ''' <summary>The team parameters that let a team open calls and decide, as the team registry sets them.</summary>
    Private Shared Sub ParametrizaEquipe(c As CenarioOperacao, equipe As BOEquipe, tipoSocorro As BOTipoSocorro)
        ' The requester is saved first so that its generated code can become the
        ' SAPHMovelACTipoSolicitante value.
        Dim solicitante As New BOSolicitante With {.Nome = equipe.Nome & " Solicitante", .CodBairro = c.Bairro.CodBairro, .Endereco = "Rua da Base", .Numeral = "5", .Transporte = False, .Ativo = True}
        solicitante.Salva()
        ' The dictionary is typed Object so that each value keeps its runtime type. The loop below
        ' uses that type to choose the parameter's value column.
        Dim valores As New Dictionary(Of BOParametroEquipe.eParametrosEquipe, Object) From {
            {BOParametroEquipe.eParametrosEquipe.SAPHMovelACAbrirChamado, True},
            {BOParametroEquipe.eParametrosEquipe.MoestraDecisaoEquipe, True},
            {BOParametroEquipe.eParametrosEquipe.SAPHMovelACTipoSolicitante, solicitante.CodSolicitante.Value},
            {BOParametroEquipe.eParametrosEquipe.SAPHMovelACGravidade, 3},
            {BOParametroEquipe.eParametrosEquipe.SAPHMovelACTipoSocorro, tipoSocorro.CodTs.Value},
            {BOParametroEquipe.eParametrosEquipe.SAPHMovelACAcionamento, 1},
            {BOParametroEquipe.eParametrosEquipe.SAPHMovelACQueixa, "Vítima encontrada pela equipe"},
            {BOParametroEquipe.eParametrosEquipe.SAPHMovelACRegulacao, "Atendimento iniciado pela equipe"}}
        For Each valor In valores
            ' Each parameter takes its enum member's name as Nome and is saved with Unico False.
            Dim p As New BOParametroEquipe With {.CodEquipe = equipe.CodEquipe, .TipoParametro = valor.Key, .Nome = valor.Key.ToString, .Unico = False}
            ' Booleans go to ValorBit and Integers to ValorInt. Anything else, here the two texts,
            ' goes to ValorString, so a Long or another numeric type would also land in the text
            ' branch.
            If TypeOf valor.Value Is Boolean Then
                p.TipoValor = eTiposValorParametro.Bit : p.ValorBit = CBool(valor.Value)
            ElseIf TypeOf valor.Value Is Integer Then
                p.TipoValor = eTiposValorParametro.Inteiro : p.ValorInt = CInt(valor.Value)
            Else
                p.TipoValor = eTiposValorParametro.Texto : p.ValorString = CStr(valor.Value)
            End If
            p.Salva()
        Next
    End Sub

    <Fact>
    Public Sub EquipeAbreChamadoEDecideQueNaoPrecisaRemover()
        Banco.Inicializa()
        Dim c = CenarioOperacao.Novo("Campo")
        Dim equipe = c.NovaEquipe("Campo USB", String.Empty)
        ParametrizaEquipe(c, equipe, CenarioOperacao.NovoTipoSocorro("Campo Queda"))
        ' Each DefineParametro call gives back a delegate. The Finally runs them so the global
        ' parameters are restored even when an assertion fails.
        Dim desfaz = {DefineParametro(eParametros.PacienteExistenteSocorro, eTiposValorParametro.Bit, True), DefineParametro(eParametros.DiagDemaisSocorros, eTiposValorParametro.Bit, True)}
        Try
            ' The call is opened from the team's GPSId alone. Everything else comes from the
            ' parameters set by ParametrizaEquipe.
            GeradorChamadoEquipe.AbreSolicitacaoEquipe(equipe.GPSId)

            ' The team is on its way to the call opened at its base, for an unidentified patient.
            equipe.Carrega(equipe.CodEquipe.Value)
            ' Evento holds the enum's number, so the expected value is converted with CInt.
            Assert.Equal(CInt(eEventos.Deslocar), equipe.Evento.Evento)
            Dim decisaoAbertura = equipe.Evento.Decisao
            Assert.Equal(-2, decisaoAbertura.CodUsuario)
            Assert.Equal(CInt(eMotivo.Socorro), decisaoAbertura.Paciente.Chamado.Motivo)
            Assert.Equal("Vítima encontrada pela equipe", decisaoAbertura.Paciente.Chamado.Descricao)
            Assert.True(decisaoAbertura.Paciente.IdentIgnorada)

            Call New GeradorDecisaoEquipe().RegistraDecisao(equipe, New BODecisao With {.CodPaciente = decisaoAbertura.CodPaciente, .Decisao = eDecisoes.RemocaoNaoNecessaria, .Descricao = "Atendido no local"})

            Dim segunda = BODecisao.CarregaArray(New FiltroDecisao With {.CodPaciente = decisaoAbertura.CodPaciente}).Single(Function(d) d.TipoDecisao = eTipoDecisao.Segunda)
            Assert.Equal(CInt(eDecisoes.RemocaoNaoNecessaria), segunda.Decisao)
            Assert.Equal(-2, segunda.CodUsuario)
            Assert.Equal(3, segunda.Gravidade)
            equipe.Carrega(equipe.CodEquipe.Value)
            ' Deciding that no removal is needed moves the team's event to Cancelado and the
            ' patient to Finalizado.
            Assert.Equal(CInt(eEventos.Cancelado), equipe.Evento.Evento)
            Dim paciente As New BOPaciente
            paciente.Carrega(decisaoAbertura.CodPaciente.Value)
            Assert.Equal(CInt(eSituacaoPaciente.Finalizado), paciente.Situacao)
        Finally
            For Each d In desfaz
                d()
            Next
        End Try
    End Sub

    <Fact>
    Public Sub EquipeForaDeOperacaoOuEmMissaoNaoAbreChamado()
        Banco.Inicializa()
        Dim c = CenarioOperacao.Novo("Parada")
        Dim equipe = c.NovaEquipe("Parada USB", String.Empty)
        ParametrizaEquipe(c, equipe, CenarioOperacao.NovoTipoSocorro("Parada Queda"))
        Dim desfaz = DefineParametro(eParametros.PacienteExistenteSocorro, eTiposValorParametro.Bit, True)
        Try
            ' A team set to ForaDeAcao is refused as not operational. An unknown GPSId is refused
            ' with a message that quotes it.
            equipe.Situacao = eSituacaoEquipe.ForaDeAcao
            equipe.Salva()
            Assert.Equal("Equipe não se encontra operacional.", Assert.Throws(Of ApplicationException)(Sub() GeradorChamadoEquipe.AbreSolicitacaoEquipe(equipe.GPSId)).Message)
            Assert.Equal("Não foi possível encontrar uma equipe registrada para 'Parada nenhuma'", Assert.Throws(Of ApplicationException)(Sub() GeradorChamadoEquipe.AbreSolicitacaoEquipe("Parada nenhuma")).Message)

            equipe.Carrega(equipe.CodEquipe.Value)
            ' Back to Operacional, a first call is opened. A second request while the team is
            ' already on that call is refused as unavailable.
            equipe.Situacao = eSituacaoEquipe.Operacional
            equipe.Salva()
            GeradorChamadoEquipe.AbreSolicitacaoEquipe(equipe.GPSId)
            Assert.Equal("Equipe não está disponível.", Assert.Throws(Of ApplicationException)(Sub() GeradorChamadoEquipe.AbreSolicitacaoEquipe(equipe.GPSId)).Message)
        Finally
            ' Here only one parameter was changed, so desfaz is a single delegate rather than an
            ' array.
            desfaz()
        End Try
    End Sub

End Class
