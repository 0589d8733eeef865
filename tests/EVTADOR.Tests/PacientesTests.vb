Imports SAPHPBO.Enumeradores
''' <summary>
''' Patients, and the open patients of a team (decided to it and not yet released by it).
''' </summary>
Public Class PacientesTests

    ''' <summary>
    ''' Saves a patient under the given call code, first in order, with fixed sex, situation and
    ''' client type.
    ''' </summary>
    Private Shared Function NovoPaciente(nCodChamado As Integer, sNome As String) As BOPaciente
        Dim oPaciente As New BOPaciente With {.CodChamado = nCodChamado, .Nome = sNome, .IdentIgnorada = False, .Ordem = 1, .Sexo = "F", .Situacao = 1, .TipoCliente = 1}
        oPaciente.Salva()
        Return oPaciente
    End Function

    ''' <summary>
    ''' Saves a decision that assigns the patient to the given team at place 1 and time.
    ''' </summary>
    Private Shared Function NovaDecisao(oPaciente As BOPaciente, nCodEquipe As Integer, dDataHora As Date) As BODecisao
        Dim oDecisao As New BODecisao With {.CodPaciente = oPaciente.CodPaciente, .CodEquipe = nCodEquipe, .CodLocal = 1, .CodUsuario = 1, .Datahora = dDataHora, .Decisao = eDecisoes.IntervencaoNecessariaEPossivel, .Medicalizado = False}
        oDecisao.Salva()
        Return oDecisao
    End Function

    <Fact>
    Public Sub PacientesAbertosDaEquipeSaoOsAindaNaoLiberados()
        Banco.Inicializa()
        ' Both patients are decided to this same team, half an hour before the release event.
        Const Equipe As Integer = 1715
        Dim dInicio As Date = Now.AddMinutes(-30)
        Dim oAberto = NovoPaciente(17001, "Pacientes Ana")
        NovaDecisao(oAberto, Equipe, dInicio)
        Dim oLiberado = NovoPaciente(17002, "Pacientes Bia")
        Dim oDecisao = NovaDecisao(oLiberado, Equipe, dInicio)
        ' Event 7 on the team's decision releases the patient from it.
        Dim oEvento As New BOEvento With {.CodDecisao = oDecisao.CodDecisao, .CodEquipe = Equipe, .CodUsuario = 1, .Datahora = Now, .Evento = eEventos.Retornando}
        oEvento.Salva()

        ' Only the patient without the releasing event is still open for the team.
        Assert.Equal({"Pacientes Ana"}, BOPaciente.PacientesAbertosDaEquipe(Equipe, Nothing).Select(Function(p) p.Nome).ToArray)
        ' The patients of the call being handled are left out.
        Assert.Empty(BOPaciente.PacientesAbertosDaEquipe(Equipe, 17001))
        ' The call's last patient is the one saved under that call code.
        Assert.Equal(oAberto.CodPaciente, BOPaciente.BuscaUltimoPaciente(17001).CodPaciente)
    End Sub

    <Fact>
    Public Sub EncaminharParaEnfermagemMantemOLocalDaUltimaDecisao()
        Banco.Inicializa()
        ' The scenario's user may open rescue calls, which AbreChamado below needs.
        Dim c = CenarioOperacao.Novo("Enfermagem", eDireitos.AberturaChamadoSocorro)
        Dim resposta = BOChamado.AbreChamado(c.DadosSocorro("Rita Enfermagem", "Tontura"))
        Assert.True(resposta.Sucesso, CenarioOperacao.Texto(resposta.Mensagens))
        ' Opening the call leaves exactly one patient under it.
        Dim oPaciente = BOPaciente.CarregaArray(New FiltroPaciente With {.CodChamado = resposta.CodChamado}).Single()
        Dim oOutro As New BOChamado
        ' A second call is opened only for its origin place, which differs from the first call's
        ' origin.
        oOutro.Carrega(BOChamado.AbreChamado(c.DadosSocorro("Lia Enfermagem", "Queda")).CodChamado.Value)
        ' The regulator's last decision, with no team, at a place other than the call's origin.
        Dim oAnterior As New BODecisao With {.CodPaciente = oPaciente.CodPaciente, .CodLocal = oOutro.CodOrigem, .CodUsuario = c.Usuario.CodUsuario, .Datahora = Now.AddMinutes(-5), .Decisao = eDecisoes.IntervencaoNecessariaEPossivel, .Medicalizado = False}
        oAnterior.Salva()

        ' Forwarding answers True and adds a MantemRegulacao decision for the call's patient.
        Assert.True(BOChamado.DecisaoEncaminharParaEnfermagem(resposta.CodChamado.Value, c.Usuario.CodUsuario.Value))

        Dim oEncaminhada = BODecisao.CarregaArray(New FiltroDecisao With {.CodPaciente = oPaciente.CodPaciente}).Single(Function(d) d.Decisao = eDecisoes.MantemRegulacao)
        ' The forwarded decision keeps the place of the last decision, not the call's origin.
        Assert.Equal(oOutro.CodOrigem, oEncaminhada.CodLocal)
    End Sub

    <Fact>
    Public Sub PacienteNovoSalvoComoCopiaGanhaCodigo()
        Banco.Inicializa()
        ' SaveAs is set on a patient that has no code yet; Salva still gives it a code under which
        ' it can be reread.
        Dim oPaciente As New BOPaciente With {.CodChamado = 17003, .Nome = "Pacientes Copia", .IdentIgnorada = False, .Ordem = 1, .Sexo = "F", .Situacao = 1, .TipoCliente = 1, .SaveAs = True}
        oPaciente.Salva()
        Dim oLido As New BOPaciente
        Assert.True(oLido.Carrega(oPaciente.CodPaciente.Value))
        Assert.Equal("Pacientes Copia", oLido.Nome)
    End Sub

End Class
