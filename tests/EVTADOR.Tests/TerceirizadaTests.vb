Imports DetalhesChamado = EVTADOR.BOChamadoSyncTerceirizada.DetalhesChamadoRO

''' <summary>
''' Outsourced providers: a call forwarded by a partner's center is created here, and local codes
''' are translated into the partner's.
''' </summary>
Public Class TerceirizadaTests

    ''' <summary>
    ''' Builds a one-patient call for the partner flow. Each decision type given becomes one
    ''' decision, dated ten minutes back plus its index, so types (1, 2) give decisions at Now-10
    ''' and Now-9 minutes, described "Decisão remota 0" and "Decisão remota 1". No types give an
    ''' empty list. The call and the patient both carry client code C39.
    ''' </summary>
    Private Shared Function Detalhes(sPaciente As String, ParamArray aTiposDecisao As Integer()) As DetalhesChamado
        Dim oPaciente As New DetalhesChamado.DetalhesPaciente With {
            .Paciente = New BOPaciente With {.Nome = sPaciente, .IdentIgnorada = False, .Ordem = 1, .Sexo = "F", .TipoCliente = 1, .CodCliente = "C39"},
            .Avaliacoes = New List(Of DetalhesChamado.DetalhesPaciente.DetalhesAvaliacao),
            .Decisoes = aTiposDecisao.Select(Function(t, i) New DetalhesChamado.DetalhesPaciente.DetalhesDecisao With {
                .Decisao = New BODecisao With {.TipoDecisao = t, .Datahora = Now.AddMinutes(-10 + i), .Medicalizado = False, .Descricao = "Decisão remota " & i}}).ToList()}
        Return New DetalhesChamado With {
            .Chamado = New BOChamado With {.Descricao = "Chamado remoto Terceirizada", .Motivo = 1, .MotivoRegistrado = 1, .Relacao = 1, .Situacao = eSituacaoChamado.Regulacao, .CodCliente = "C39"},
            .Origem = New BOLocal With {.CodBairro = 1, .Endereco = "Rua da Parceira", .Numeral = "39", .Referencia = "Perto da praça", .EquipesReservadas = False, .LeitoConfirmado = False, .Reagendavel = False, .Retornar = False},
            .Pacientes = New List(Of DetalhesChamado.DetalhesPaciente) From {oPaciente}}
    End Function

    <Fact>
    Public Sub ChamadoDaCentralTerceirizadaECriadoComDecisoesEAndamento()
        Banco.Inicializa()
        Dim oInfo As DetalhesChamado = Detalhes("Paciente Terceirizada", 1, 1)
        ' An empty string means success. Creation writes the new call's code into
        ' oInfo.Chamado.CodChamado and the origin's code into oInfo.Origem.CodLocal, and the
        ' asserts below read both back. The partner center's number 3939 reappears in the
        ' observation text.
        Assert.Equal("", BOChamadoSyncTerceirizada.CriaChamadoTerceirizada(3939, New BOUsuario With {.CodUsuario = -101}, oInfo))

        Dim nCod As Integer = oInfo.Chamado.CodChamado.Value
        Dim oChamado As New BOChamado
        Assert.True(oChamado.Carrega(nCod))
        Assert.Equal(oInfo.Origem.CodLocal, oChamado.CodOrigem)
        Assert.Equal(-101, oChamado.CodUsuario)
        ' The requester is optional here, so the client data is blanked.
        Assert.Equal("", oChamado.CodCliente)
        Dim oPaciente As BOPaciente = BOPaciente.CarregaArray(New FiltroPaciente With {.CodChamado = nCod}).Single()
        Assert.Equal(1, oPaciente.Situacao)
        Dim aDecisoes = BODecisao.CarregaArray(New FiltroDecisao With {.CodPaciente = oPaciente.CodPaciente})
        ' Two type-1 decisions are stored, each with the decision value 10.
        Assert.Equal({10, 10}, aDecisoes.Select(Function(d) d.Decisao.Value).ToArray())
        Dim oAndamento As New BOAndamento
        Assert.True(oAndamento.CarregaAK1(nCod, Nothing))
        Assert.Equal("Boa Viagem", oAndamento.Bairro)
        ' The progress row points at the latest decision, the one with the highest code.
        Assert.Equal(aDecisoes.Max(Function(d) d.CodDecisao), oAndamento.CodDecisao)
        Dim oObs As BOObservacao = BOObservacao.CarregaArray(New FiltroObservacao With {.CodChamado = nCod}).Single()
        ' The observation is written by user -1, not by the caller -101.
        Assert.Equal(-1, oObs.CodUsuario)
        Assert.Equal(String.Format(ML.Valor("wObservacaoChamadoRemotoAberto"), "3939"), oObs.Obs)
    End Sub

    <Fact>
    Public Sub ChamadoTerceirizadoRecusaUsuarioPacientesEDecisoesForaDaRegra()
        Banco.Inicializa()
        Dim oUsuario As New BOUsuario With {.CodUsuario = -101}
        ' Each case below breaks one rule and gets its own message. User -99 lacks the right that
        ' -101 has.
        Assert.Equal(ML.Valor("wUsuarioSemPermissao"), BOChamadoSyncTerceirizada.ValidaCriaChamadoTerceirizada(1, New BOUsuario With {.CodUsuario = -99}, Detalhes("P", 1)))
        Dim oDois As DetalhesChamado = Detalhes("P", 1)
        ' The same patient object is added twice, which gives two entries, and the one-patient
        ' rule refuses them.
        oDois.Pacientes.Add(oDois.Pacientes(0))
        Assert.Equal(ML.Valor("wTerceirizadaRestricaoQtdPacientes"), BOChamadoSyncTerceirizada.ValidaCriaChamadoTerceirizada(1, oUsuario, oDois))
        ' A name made only of a space counts as not given.
        Assert.Equal(ML.Valor("wTerceirizadaNomePacienteNaoInformado"), BOChamadoSyncTerceirizada.ValidaCriaChamadoTerceirizada(1, oUsuario, Detalhes(" ", 1)))
        ' With no decision types the patient has no decision at all.
        Assert.Equal(ML.Valor("wTerceirizadaDecisaoNaoInformada"), BOChamadoSyncTerceirizada.ValidaCriaChamadoTerceirizada(1, oUsuario, Detalhes("P")))
        ' A refused call writes nothing.
        Dim oSegunda As DetalhesChamado = Detalhes("P", 1, 2)
        ' Creation returns the validation message instead of throwing. Mixing types 1 and 2 is
        ' refused, while two type-1 decisions passed in the first test.
        Assert.Equal(ML.Valor("wTerceirizadaTipoDeDecisaoIncorreto"), BOChamadoSyncTerceirizada.CriaChamadoTerceirizada(1, oUsuario, oSegunda))
        Assert.False(oSegunda.Chamado.CodChamado.HasValue)
    End Sub

    <Fact>
    Public Sub TradutorDaValorDaParceiraPadraoOuOLocal()
        Banco.Inicializa()
        ' A six-character GUID suffix keeps the name unique across runs.
        Dim oParceira As New BOTerceirizada With {.Nome = "Parceira Terceirizada " & Guid.NewGuid().ToString("N").Substring(0, 6), .Ativo = True}
        oParceira.Salva()
        Dim nCod As Integer = oParceira.CodTerceirizada.Value
        ' Sets the Hospital default and two terms for this partner in one update.
        BOTerceirizadaTradutor.AtualizaTermosTradutor(nCod, eTradutorTipo.Hospital, "H-PADRAO", New Specialized.NameValueCollection From {{"12", "H-12"}, {"13", "H-13"}})
        ' Lookup goes term, then default, then the value itself. 12 has a term and 99 falls to the
        ' default. Especialidade has neither, so 99 comes back unchanged.
        Assert.Equal("H-12", BOTerceirizadaTradutor.BuscaValor(nCod, eTradutorTipo.Hospital, "12"))
        Assert.Equal("H-PADRAO", BOTerceirizadaTradutor.BuscaValor(nCod, eTradutorTipo.Hospital, "99"))
        Assert.Equal("99", BOTerceirizadaTradutor.BuscaValor(nCod, eTradutorTipo.Especialidade, "99"))

        ' A blank value rolls the whole update back: the old terms stay.
        Assert.Throws(Of ApplicationException)(Sub() BOTerceirizadaTradutor.AtualizaTermosTradutor(nCod, eTradutorTipo.Hospital, "", New Specialized.NameValueCollection From {{"12", "H-NOVO"}, {"13", " "}}))
        Assert.Equal("H-12", BOTerceirizadaTradutor.BuscaValor(nCod, eTradutorTipo.Hospital, "12"))
        ' BuscaValorPadrao reads the default alone, and the failed call's empty default did not
        ' replace it either.
        Assert.Equal("H-PADRAO", BOTerceirizadaTradutor.BuscaValorPadrao(nCod, eTradutorTipo.Hospital))

        ' Without a default the untranslated value goes as it is.
        BOTerceirizadaTradutor.AtualizaTermosTradutor(nCod, eTradutorTipo.Hospital, "", New Specialized.NameValueCollection From {{"12", "H-12"}})
        ' The update replaces the whole set. 13 was left out and the default emptied, so 13, which
        ' gave H-13 before, now comes back as 13.
        Assert.Equal("13", BOTerceirizadaTradutor.BuscaValor(nCod, eTradutorTipo.Hospital, "13"))
        ' The name also reaches the DataWarehouse database. Only its first 21 characters are
        ' compared, which leaves out the random suffix.
        Assert.Equal("Parceira Terceirizada", DBControl.CarregaDT("SELECT NOME FROM TERCEIRIZADAS WHERE COD_TERCEIRIZADA = " & nCod, Nothing, eDatabases.DataWarehouse).Rows(0)(0).ToString().Substring(0, 21))
    End Sub

    <Fact>
    Public Sub ParceiraQueDeixaAEquipeRemoveSoASuaLigacao()
        Banco.Inicializa()
        Dim sUnico = Guid.NewGuid().ToString("N").Substring(0, 6)
        ' EquipesTests.NovaEquipe gives a new team with its own unique name.
        Dim oEquipe = EquipesTests.NovaEquipe("Eq Terc " & sUnico)
        Dim oPrimeira As New BOTerceirizada With {.Nome = "Primeira Terceirizada " & sUnico, .Ativo = True}
        oPrimeira.Salva()
        Dim oSegunda As New BOTerceirizada With {.Nome = "Segunda Terceirizada " & sUnico, .Ativo = True}
        oSegunda.Salva()
        ' The team is linked to the second partner first, then to the first; the first then drops it.
        For Each nParceira In {oSegunda.CodTerceirizada, oPrimeira.CodTerceirizada}
            Using oLista As New ListBox
                oLista.Items.Add(New SyleNia.ListItem(oEquipe.Nome, CStr(oEquipe.CodEquipe)))
                ' Saves the list as this partner's set of teams, so each pass links the one team
                ' to one partner.
                BOEquipeTerceirizada.SalvaListaCodTerceirizada(oLista, nParceira)
            End Using
        Next
        Using oLista As New ListBox
            ' An empty list for the first partner clears that partner's links.
            BOEquipeTerceirizada.SalvaListaCodTerceirizada(oLista, oPrimeira.CodTerceirizada)
        End Using
        Dim ligacoes = BOEquipeTerceirizada.CarregaArray(New FiltroEquipeTerceirizada With {.CodEquipe = oEquipe.CodEquipe})
        ' Only the second partner's link is left, so clearing one partner's list touches no other
        ' partner's rows.
        Assert.Equal(oSegunda.CodTerceirizada, Assert.Single(ligacoes).CodTerceirizada)
    End Sub

    <Fact>
    Public Sub TerceirizadaSalvaDuasVezesSemRecarregar()
        Banco.Inicializa()
        Dim oParceira As New BOTerceirizada With {.Nome = "Parceira Salva " & Guid.NewGuid().ToString("N").Substring(0, 6), .Ativo = True}
        ' The first save gives the object its code. The next two saves must update that same row
        ' without a reload, and the last value, True, is the one read back.
        oParceira.Salva()
        oParceira.Ativo = False
        oParceira.Salva()
        oParceira.Ativo = True
        oParceira.Salva()
        Dim oLida As New BOTerceirizada
        Assert.True(oLida.Carrega(oParceira.CodTerceirizada.Value))
        Assert.True(oLida.Ativo)
    End Sub

End Class
