Imports SAPHPBO.Enumeradores

''' <summary>
''' E20: teams, their vehicle and their selection lock, through BOEquipe, BOEvento and BOEquipeVeiculo.
''' </summary>
Public Class EquipesTests

    ''' <summary>A team of the E20 tests, saved through BOEquipe.Salva as the team register does.</summary>
    Friend Shared Function NovaEquipe(Nome As String, Optional CodVeiculo As Integer? = Nothing, Optional GPSId As String = "") As BOEquipe
        Dim oEquipe As New BOEquipe With {.Nome = Nome, .CodTipoEquipe = 1, .CodCentral = 1, .CodBase = 1, .CodVeiculo = CodVeiculo,
                                          .Situacao = If(CodVeiculo.HasValue, eSituacaoEquipe.Operacional, eSituacaoEquipe.Inativa), .GPSId = GPSId}
        oEquipe.Salva()
        oEquipe.Carrega(oEquipe.CodEquipe.Value)
        Return oEquipe
    End Function

    Friend Shared Function NovoVeiculo(Placa As String, Optional GPSId As String = "") As BOVeiculo
        Dim oVeiculo As New BOVeiculo With {.Placa = Placa, .CodCentral = 1, .Tipo = "USA", .Ativo = True, .GPSId = GPSId}
        oVeiculo.Salva()
        Return oVeiculo
    End Function

    <Fact>
    Public Sub LiberaEquipeSoltaApenasASelecaoDoProprioUsuario()
        Banco.Inicializa()
        Dim oEquipe = NovaEquipe("E20 Liberada")
        Dim oSelecao As New BOEvento With {.CodEquipe = oEquipe.CodEquipe, .CodUsuario = 2001, .Datahora = Now, .Evento = eEventos.Selecionado}
        oSelecao.Salva()
        oEquipe.CodEventoSelecao = oSelecao.CodEvento
        oEquipe.Salva()

        ' Another user's lock stays; the user who selected the team frees it.
        For Each CodUsuario In {2002, 2001}
            Dim Trans As Object = DBControl.CriaTransacao(eDatabases.Producao)
            BOEquipe.LiberaEquipe(oEquipe.CodEquipe, CodUsuario, Trans)
            DBControl.FinalizaTransacao(Trans, True)
            Assert.True(oEquipe.Carrega(oEquipe.CodEquipe.Value))
            Assert.Equal(If(CodUsuario = 2001, Nothing, oSelecao.CodEvento), oEquipe.CodEventoSelecao)
        Next
    End Sub

    <Fact>
    Public Sub SalvaRecusaVeiculoOuGPSDeOutraEquipeERegistraATrocaDeVeiculo()
        Banco.Inicializa()
        Dim oVeiculo1 = NovoVeiculo("E20A001")
        Dim oVeiculo2 = NovoVeiculo("E20A002")
        Dim oEquipe = NovaEquipe("E20 Troca", oVeiculo1.CodVeiculo, "E20-GPS-1")
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() NovaEquipe("E20 Outra", oVeiculo1.CodVeiculo))
        Assert.Contains("E20 Troca", ex.Message)
        ex = Assert.Throws(Of ApplicationException)(Sub() NovaEquipe("E20 Outra", oVeiculo2.CodVeiculo, "E20-GPS-1"))
        Assert.Contains("E20 Troca", ex.Message)

        ' The team's tracker is in its history; a swap saved as EquipeTrocaVeiculo closes the old
        ' vehicle's period and opens the new one.
        Assert.Equal("E20-GPS-1", BOGPSIDEquipe.CarregaArray(New FiltroGPSIDEquipe With {.CodEquipe = oEquipe.CodEquipe}).Single.GPSId)
        For Each oVeiculo In {oVeiculo1, oVeiculo2}
            oEquipe.Carrega(oEquipe.CodEquipe.Value)
            oEquipe.CodVeiculo = oVeiculo.CodVeiculo
            oEquipe.Salva(New BOLogInfo(2001, eOperacoes.EquipeTrocaVeiculo), Nothing)
        Next
        Dim aPeriodos = BOEquipeVeiculo.CarregaArray(New FiltroEquipeVeiculo With {.CodEquipe = oEquipe.CodEquipe}).OrderBy(Function(x) x.CodEv).ToArray
        Assert.Equal({oVeiculo1.CodVeiculo, oVeiculo2.CodVeiculo}, aPeriodos.Select(Function(x) x.CodVeiculo))
        Assert.NotNull(aPeriodos(0).Datahorafim)
        Assert.Null(aPeriodos(1).Datahorafim)
    End Sub

End Class
