Imports SAPHPBO.Enumeradores

''' <summary>
''' Teams, their vehicle and their selection lock, through BOEquipe, BOEvento and BOEquipeVeiculo.
''' </summary>
Public Class EquipesTests

    ''' <summary>A team of these tests, saved through BOEquipe.Salva as the team register does.</summary>
    Friend Shared Function NovaEquipe(Nome As String, Optional CodVeiculo As Integer? = Nothing, Optional GPSId As String = "", Optional CodBase As Integer = 1) As BOEquipe
        ' Every team made here has team type 1 and central 1. A team given a vehicle is saved
        ' Operacional and one without a vehicle is saved Inativa, so a caller that passes only a
        ' name gets an inactive team with no vehicle and no GPS id.
        Dim oEquipe As New BOEquipe With {.Nome = Nome, .CodTipoEquipe = 1, .CodCentral = 1, .CodBase = CodBase, .CodVeiculo = CodVeiculo,
                                          .Situacao = If(CodVeiculo.HasValue, eSituacaoEquipe.Operacional, eSituacaoEquipe.Inativa), .GPSId = GPSId}
        oEquipe.Salva()
        ' The reload gives the caller the team as it was stored, with the CodEquipe that Salva
        ' assigned; reading CodEquipe.Value throws if Salva left it empty.
        oEquipe.Carrega(oEquipe.CodEquipe.Value)
        Return oEquipe
    End Function

    ''' <summary>
    ''' Unlike NovaEquipe, the vehicle is not reloaded, so callers use the object as it stands after
    ''' Salva, including its CodVeiculo.
    ''' </summary>
    Friend Shared Function NovoVeiculo(Placa As String, Optional GPSId As String = "") As BOVeiculo
        Dim oVeiculo As New BOVeiculo With {.Placa = Placa, .CodCentral = 1, .Tipo = "USA", .Ativo = True, .GPSId = GPSId}
        oVeiculo.Salva()
        Return oVeiculo
    End Function

    <Fact>
    Public Sub LiberaEquipeSoltaApenasASelecaoDoProprioUsuario()
        Banco.Inicializa()
        Dim oEquipe = NovaEquipe("Equipes Liberada")
        ' The lock is an eEventos.Selecionado event owned by user 2001. The team refers to it
        ' through CodEventoSelecao, and LiberaEquipe compares the calling user against that
        ' event's owner.
        Dim oSelecao As New BOEvento With {.CodEquipe = oEquipe.CodEquipe, .CodUsuario = 2001, .Datahora = Now, .Evento = eEventos.Selecionado}
        oSelecao.Salva()
        oEquipe.CodEventoSelecao = oSelecao.CodEvento
        oEquipe.Salva()

        ' Another user's lock stays; the user who selected the team frees it.
        For Each CodUsuario In {2002, 2001}
            ' Each release runs in its own transaction, and that transaction is finished before
            ' Carrega, so the reload reads what LiberaEquipe wrote.
            Dim Trans As Object = DBControl.CriaTransacao(eDatabases.Producao)
            BOEquipe.LiberaEquipe(oEquipe.CodEquipe, CodUsuario, Trans)
            DBControl.FinalizaTransacao(Trans, True)
            Assert.True(oEquipe.Carrega(oEquipe.CodEquipe.Value))
            ' The order of the users matters. User 2002 goes first, while the lock still exists,
            ' and the selection survives. User 2001 then clears it to Nothing. With 2001 first,
            ' the 2002 pass would find no lock and prove nothing.
            Assert.Equal(If(CodUsuario = 2001, Nothing, oSelecao.CodEvento), oEquipe.CodEventoSelecao)
        Next
    End Sub

    <Fact>
    Public Sub SalvaRecusaVeiculoOuGPSDeOutraEquipeERegistraATrocaDeVeiculo()
        Banco.Inicializa()
        Dim oVeiculo1 = NovoVeiculo("EQUIPEA001")
        Dim oVeiculo2 = NovoVeiculo("EQUIPEA002")
        Dim oEquipe = NovaEquipe("Equipes Troca", oVeiculo1.CodVeiculo, "Equipes-GPS-1")
        ' Vehicle 1 already belongs to Equipes Troca, so a second team with it is refused, and the
        ' message names the team holding the vehicle.
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() NovaEquipe("Equipes Outra", oVeiculo1.CodVeiculo))
        Assert.Contains("Equipes Troca", ex.Message)
        ' Vehicle 2 is free, so this refusal comes only from the GPS id Equipes-GPS-1, which
        ' Equipes Troca already uses.
        ex = Assert.Throws(Of ApplicationException)(Sub() NovaEquipe("Equipes Outra", oVeiculo2.CodVeiculo, "Equipes-GPS-1"))
        Assert.Contains("Equipes Troca", ex.Message)

        ' The team's tracker is in its history; a swap saved as EquipeTrocaVeiculo closes the old
        ' vehicle's period and opens the new one.
        Assert.Equal("Equipes-GPS-1", BOGPSIDEquipe.CarregaArray(New FiltroGPSIDEquipe With {.CodEquipe = oEquipe.CodEquipe}).Single.GPSId)
        For Each oVeiculo In {oVeiculo1, oVeiculo2}
            ' Each pass reloads before changing the vehicle, so Salva starts from the stored team.
            ' The first pass sets the vehicle the team already has, and the second moves the team
            ' to vehicle 2.
            oEquipe.Carrega(oEquipe.CodEquipe.Value)
            oEquipe.CodVeiculo = oVeiculo.CodVeiculo
            oEquipe.Salva(New BOLogInfo(2001, eOperacoes.EquipeTrocaVeiculo), Nothing)
        Next
        ' Periods are sorted by CodEv to get their sequence. The test expects exactly two: vehicle
        ' 1 closed with a Datahorafim, then vehicle 2 still open.
        Dim aPeriodos = BOEquipeVeiculo.CarregaArray(New FiltroEquipeVeiculo With {.CodEquipe = oEquipe.CodEquipe}).OrderBy(Function(x) x.CodEv).ToArray
        Assert.Equal({oVeiculo1.CodVeiculo, oVeiculo2.CodVeiculo}, aPeriodos.Select(Function(x) x.CodVeiculo))
        Assert.NotNull(aPeriodos(0).Datahorafim)
        Assert.Null(aPeriodos(1).Datahorafim)
    End Sub

    <Fact>
    Public Sub ComARegra128OVeiculoPrecisaDeUmTipoAceitoPeloTipoDaEquipe()
        Banco.Inicializa()
        Dim oTipoEquipe As New BOTipoEquipe With {.Nome = "Equipes Suporte avançado", .Ativo = True}
        oTipoEquipe.Salva()
        Dim oTipoVeiculo As New BOTipoVeiculo With {.Nome = "Equipes Furgão UTI"}
        oTipoVeiculo.Salva()
        Dim oVeiculo As New BOVeiculo With {.Placa = "EQUIPEC001", .CodCentral = 1, .Tipo = "USA", .Ativo = True, .CodTipoVeiculo = oTipoVeiculo.CodTipoVeiculo}
        oVeiculo.Salva()
        ' The rule is switched on only after the types and the vehicle are saved, and the Finally
        ' switches it off again, so other tests run with the rule off even when an assertion
        ' fails.
        DefineRegra(eParametros.EquipeConsistirTipoVeiculo, True)
        Try
            Dim oEquipe As New BOEquipe With {.Nome = "Equipes Regra 128", .CodTipoEquipe = oTipoEquipe.CodTipoEquipe, .CodCentral = 1, .CodBase = 1,
                                              .CodVeiculo = oVeiculo.CodVeiculo, .Situacao = eSituacaoEquipe.Operacional}
            ' The new team type does not yet accept the vehicle type, so Salva throws and the
            ' message carries the team's name.
            Assert.Contains("Equipes Regra 128", Assert.Throws(Of ApplicationException)(Sub() oEquipe.Salva()).Message)
            ' Once the team type takes that vehicle type, the team is saved.
            Dim oTiposAceitos As New ListBox
            ' SalvaListaCodTipoEquipe takes a ListBox in which each item value is a vehicle-type
            ' code as text, and saves those codes as accepted by the given team type.
            oTiposAceitos.Items.Add(New SyleNia.ListItem(oTipoVeiculo.Nome, CStr(oTipoVeiculo.CodTipoVeiculo)))
            BOTipoVeiculoTipoEquipe.SalvaListaCodTipoEquipe(oTiposAceitos, oTipoEquipe.CodTipoEquipe)
            ' The same object that was refused is saved again, and only this successful save gives
            ' it a CodEquipe.
            oEquipe.Salva()
            Assert.True(oEquipe.CodEquipe.HasValue)
        Finally
            DefineRegra(eParametros.EquipeConsistirTipoVeiculo, False)
        End Try
    End Sub

    <Fact>
    Public Sub SalvaIntegrantesTrocaATripulacaoAtualENomeiaOsInativos()
        Banco.Inicializa()
        ' Insere returns the new row's key. The team gets its own base so that the decision data
        ' below can show a base name other than base 1.
        Dim CodBase = EncaminhamentosTests.Insere("BASES", "COD_BASE", "NOME, ATIVO", "'Equipes Base', 1")
        Dim oEquipe = NovaEquipe("Equipes Tripulada", CodBase:=CodBase)
        Dim CodFP = EncaminhamentosTests.Insere("FUNCOES_PROFISSIONAIS", "COD_FP", "NOME, NOME_CURTO, INTEGRANTE", "'Equipes Condutor', 'COND', 1")
        Dim CodAtivo = EncaminhamentosTests.Insere("PESSOAS", "COD_PESSOA", "COD_FP, NOME, ATIVO", $"{CodFP}, 'Equipes Ana', 1")
        Dim CodInativo = EncaminhamentosTests.Insere("PESSOAS", "COD_PESSOA", "COD_FP, NOME, ATIVO", $"{CodFP}, 'Equipes Bruno', 0")

        ' Both people are sent. Only the active one becomes crew, and SalvaIntegrantes returns the
        ' names of the refused ones after the prefix "Inativos/Inexistentes: ". An all-active
        ' roster returns an empty string, as the call at the end of this test shows.
        Assert.Equal("Inativos/Inexistentes: Equipes Bruno", BOIntegrante.SalvaIntegrantes(New List(Of Integer) From {CodAtivo, CodInativo}, oEquipe.CodEquipe.Value, BOEquipe.EquipeAtual, 2001))
        Dim oLista As New ListBox
        ' CarregaListaFKCodEquipe fills the ListBox with the team's current crew, and each item
        ' value is a person code as text.
        BOIntegrante.CarregaListaFKCodEquipe(oLista, oEquipe.CodEquipe, BOEquipe.EquipeAtual, True, Nothing)
        Assert.Equal({CStr(CodAtivo)}, oLista.Items.Cast(Of SyleNia.ListItem).Select(Function(x) x.Value))
        ' Single asserts that the history has exactly one row, for the active person, carrying the
        ' function that person held.
        Dim oHistorico = BOIntegranteHistorico.CarregaArray(New FiltroIntegranteHistorico With {.CodEquipe = oEquipe.CodEquipe}).Single
        Assert.Equal(CodAtivo, oHistorico.CodPessoa)
        Assert.Equal(CodFP, oHistorico.CodFP)

        ' A decision keeps the crew as it was.
        BOInfoEquipe.GeraDadosDecisao(20001, oEquipe.CodEquipe.Value, 2001)
        Dim oInfo = BOInfoEquipe.CarregaArray(New FiltroInfoEquipe With {.CodDecisao = 20001}).Single
        ' The snapshot keeps the person's name, the function's NOME_CURTO, the team name and the
        ' base name inserted above.
        Assert.Equal({"Equipes Ana", "COND", "Equipes Tripulada", "Equipes Base"}, {oInfo.NomePessoa, oInfo.Funcao, oInfo.Equipe, oInfo.Base})

        ' An empty roster takes the crew off the team.
        Assert.Equal("", BOIntegrante.SalvaIntegrantes(New List(Of Integer), oEquipe.CodEquipe.Value, BOEquipe.EquipeAtual, 2001))
        ' The same ListBox is refilled, so this empty result also relies on the call dropping the
        ' items it loaded earlier.
        BOIntegrante.CarregaListaFKCodEquipe(oLista, oEquipe.CodEquipe, BOEquipe.EquipeAtual, True, Nothing)
        Assert.Empty(oLista.Items)
    End Sub

    <Fact>
    Public Sub TiposDeEquipeAceitosPeloTipoDeVeiculoSaoSalvos()
        Banco.Inicializa()
        Dim oTipoVeiculo As New BOTipoVeiculo With {.Nome = "Equipes Furgão Simples"}
        oTipoVeiculo.Salva()
        Dim oBasico As New BOTipoEquipe With {.Nome = "Equipes Suporte básico", .Ativo = True}
        oBasico.Salva()
        Dim oAvancado As New BOTipoEquipe With {.Nome = "Equipes Suporte avançado II", .Ativo = True}
        oAvancado.Salva()
        Dim oTiposAceitos As New ListBox
        oTiposAceitos.Items.Add(New SyleNia.ListItem(oBasico.Nome, CStr(oBasico.CodTipoEquipe)))
        oTiposAceitos.Items.Add(New SyleNia.ListItem(oAvancado.Nome, CStr(oAvancado.CodTipoEquipe)))
        ' This call is the reverse of SalvaListaCodTipoEquipe: the item values are team-type
        ' codes, saved for one vehicle type.
        BOTipoVeiculoTipoEquipe.SalvaListaCodTipoVeiculo(oTiposAceitos, oTipoVeiculo.CodTipoVeiculo)
        Dim aSalvos = BOTipoVeiculoTipoEquipe.CarregaArray(New FiltroTipoVeiculoTipoEquipe With {.CodTipoVeiculo = oTipoVeiculo.CodTipoVeiculo})
        ' The saved rows are sorted before comparing, and the expected order assumes that oBasico,
        ' saved first, has the lower code.
        Assert.Equal({oBasico.CodTipoEquipe, oAvancado.CodTipoEquipe}, aSalvos.Select(Function(x) x.CodTipoEquipe).OrderBy(Function(x) x))
    End Sub

    <Fact>
    Public Sub EquipeSalvaDeNovoSemRecarregar()
        Banco.Inicializa()
        Dim oEquipe As New BOEquipe With {.Nome = "Equipes Duas Vezes", .CodTipoEquipe = 1, .CodCentral = 1, .CodBase = 1, .Situacao = eSituacaoEquipe.Inativa}
        oEquipe.Salva()
        oEquipe.Nome = "Equipes Duas Vezes B"
        ' The second Salva on the same object, with no reload in between, must update the row,
        ' which a fresh read into another object then confirms.
        oEquipe.Salva()
        Dim oLida As New BOEquipe
        oLida.Carrega(oEquipe.CodEquipe.Value)
        Assert.Equal("Equipes Duas Vezes B", oLida.Nome)
    End Sub

    <Fact>
    Public Sub EquipeNovaSalvaComoCopiaGanhaCodigo()
        Banco.Inicializa()
        ' SaveAs is set on a team that has never been saved, and the save must still assign a code
        ' that Carrega can read back.
        Dim oEquipe As New BOEquipe With {.Nome = "Equipes Copia", .CodTipoEquipe = 1, .CodCentral = 1, .CodBase = 1, .Situacao = eSituacaoEquipe.Inativa, .SaveAs = True}
        oEquipe.Salva()
        Dim oLida As New BOEquipe
        Assert.True(oLida.Carrega(oEquipe.CodEquipe.Value))
        Assert.Equal("Equipes Copia", oLida.Nome)
    End Sub

End Class
