''' <summary>
''' Places of occurrence (LOCAIS) and their teams, and the incident types of calls and places.
''' </summary>
Public Class LocaisTests

    ''' <summary>
    ''' Each place gets a fresh neighbourhood. The call code is passed as given, with each test
    ''' using its own number.
    ''' </summary>
    Private Shared Function NovoLocal(nCodChamado As Integer) As BOLocal
        Dim oLocal As New BOLocal With {.CodBairro = NovoBairro("Bairro Locais").CodBairro, .CodChamado = nCodChamado, .Endereco = "Rua Locais",
            .EquipesReservadas = False, .LeitoConfirmado = False, .Reagendavel = False, .Retornar = 0}
        oLocal.Salva()
        Return oLocal
    End Function

    <Fact>
    Public Sub GeraSenhaLeitoGuardaNovaSenha()
        Banco.Inicializa()
        Dim oLocal As New BOLocal
        Assert.True(oLocal.Carrega(NovoLocal(97001).CodLocal.Value))

        ' GeraSenhaLeito both returns the six-digit password and stores it on the place.
        Dim sSenha = oLocal.GeraSenhaLeito()
        Assert.Matches("^[0-9]{6}$", sSenha)
        Dim oLido As New BOLocal
        Assert.True(oLido.Carrega(oLocal.CodLocal.Value))
        ' The reload shows the stored password, and other fields such as Endereco are left
        ' unchanged.
        Assert.Equal(sSenha, oLido.SenhaLeitoDestino)
        Assert.Equal("Rua Locais", oLido.Endereco)
    End Sub

    <Fact>
    Public Sub EquipesDoLocalSalvasEExcluidasPorFiltro()
        Banco.Inicializa()
        Dim oLocal = NovoLocal(97002)
        For Each nCodEquipe In {97101, 97102}
            Dim oLocalEquipe As New BOLocalEquipe With {.CodLocal = oLocal.CodLocal, .CodEquipe = nCodEquipe, .EquipeRestrita = False}
            oLocalEquipe.Salva()
        Next
        ' The place filter returns both teams saved above.
        Assert.Equal(2, BOLocalEquipe.CarregaArray(New FiltroLocalEquipe With {.CodLocal = oLocal.CodLocal}).Length)
        ' The same team twice on one place is refused by the alternate key.
        Assert.Throws(Of ApplicationException)(Sub() Call New BOLocalEquipe With {.CodLocal = oLocal.CodLocal, .CodEquipe = 97101, .EquipeRestrita = True}.Salva())

        ' Excluir deletes by a filter holding both place and team, so only team 97102 remains.
        BOLocalEquipe.Excluir(New FiltroLocalEquipe With {.CodLocal = oLocal.CodLocal, .CodEquipe = 97101})
        Dim restantes = BOLocalEquipe.CarregaArray(New FiltroLocalEquipe With {.CodLocal = oLocal.CodLocal})
        Assert.Equal(97102, Assert.Single(restantes).CodEquipe)
    End Sub

    <Fact>
    Public Sub IncidentesSalvosComCopiaNoDWEListadosPeloCache()
        Banco.Inicializa()
        ' The GUID suffix keeps the name unique, since CarregaAK1 and the name filter find the
        ' incident by name.
        Dim sNome = "Incidente Locais " & Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim oIncidente As New BOIncidente With {.Nome = sNome, .Ativo = True}
        oIncidente.Salva()
        Dim oIncidenteLocal As New BOIncidenteLocal With {.Nome = sNome, .TipoConduta = 1, .Ativo = True}
        oIncidenteLocal.Salva()
        ' Salva also writes a copy to the data warehouse, read back there by code for both
        ' incident kinds.
        Assert.Equal(sNome, DBControl.CarregaDT(String.Format("SELECT NOME FROM INCIDENTES WHERE COD_INCIDENTE = {0}", oIncidente.CodIncidente), Nothing, eDatabases.DataWarehouse).Rows(0)(0))
        Assert.Equal(sNome, DBControl.CarregaDT(String.Format("SELECT NOME FROM INCIDENTES_LOCAIS WHERE COD_INCIDENTE_LOCAL = {0}", oIncidenteLocal.CodIncidenteLocal), Nothing, eDatabases.DataWarehouse).Rows(0)(0))

        Dim oCarregado As New BOIncidente
        Assert.True(oCarregado.CarregaAK1(sNome))
        Assert.Equal(oIncidente.CodIncidente, oCarregado.CodIncidente)

        Using oLista As New ListBox
            ' The cached list, filtered to active rows, holds the new incident with its code as
            ' the item value.
            BOIncidenteLocal.CarregaListaAK1Cache(oLista, New FiltroIncidenteLocal With {.Ativo = True})
            Assert.Contains(oLista.Items.Cast(Of SyleNia.ListItem)(), Function(i) i.Text = sNome AndAlso i.Value = CStr(oIncidenteLocal.CodIncidenteLocal))
            ' Single passing after the earlier load shows CarregaListaAK1 refills the ListBox
            ' rather than appending to it.
            BOIncidente.CarregaListaAK1(oLista, New FiltroIncidente With {.Nome = sNome})
            Assert.Equal(sNome, Assert.Single(oLista.Items.Cast(Of SyleNia.ListItem)()).Text)
        End Using
    End Sub

End Class
