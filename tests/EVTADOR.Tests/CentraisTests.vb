''' <summary>
''' The operational structure: centrals, bases, support services and the units of the
''' health-plan cooperative.
''' </summary>
Public Class CentraisTests

    ''' <summary>
    ''' Appends the first eight hex digits of a new GUID, such as "Central Centrais 3f2a9c1e", so
    ''' the names stay unique across runs.
    ''' </summary>
    Private Shared Function Unico(sNome As String) As String
        Return sNome & " " & Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function

    <Fact>
    Public Sub CarregaPadraoDaACentralMarcada()
        Banco.Inicializa()
        ' Only one central may be flagged while the test runs: the others are put back afterwards.
        Dim outras = BOCentral.CarregaArray(New FiltroCentral With {.Padrao = True})
        Dim oPadrao As New BOCentral With {.Nome = Unico("Central Centrais"), .Padrao = True, .Ativo = True, .Cnes = "1234567"}
        Try
            ' Every other flagged central is unflagged first, so CarregaPadrao has only the new
            ' one to find.
            For Each oCentral In outras
                oCentral.Padrao = False
                oCentral.Salva()
            Next
            oPadrao.Salva()

            Dim oCarregada As New BOCentral
            ' CarregaPadrao loads the flagged central and returns True when it finds one.
            Assert.True(oCarregada.CarregaPadrao())
            Assert.Equal(oPadrao.CodCentral, oCarregada.CodCentral)
            Assert.Equal("1234567", oCarregada.Cnes)
            Assert.Equal(oPadrao.Nome, BOCentral.Valor2Texto(oPadrao.CodCentral.Value))
            ' The DataWarehouse copy carries the same code and name, flagged with PADRAO = 1.
            Assert.Equal(oPadrao.Nome, DBControl.CarregaDT(String.Format("SELECT NOME FROM CENTRAIS WHERE COD_CENTRAL = {0} AND PADRAO = 1", oPadrao.CodCentral), Nothing, eDatabases.DataWarehouse).Rows(0)(0))
        Finally
            ' Restores the flags on the earlier centrals and the new one, but only those that
            ' received a code. Each is reloaded before saving, and Padrao is set back to True for
            ' the earlier ones and False for the new one.
            For Each oCentral In outras.Append(oPadrao).Where(Function(c) c.CodCentral.HasValue)
                Dim oRecarregada As New BOCentral
                oRecarregada.Carrega(oCentral.CodCentral.Value)
                oRecarregada.Padrao = oCentral IsNot oPadrao
                oRecarregada.Salva()
            Next
        End Try
    End Sub

    <Fact>
    Public Sub BaseGeorreferenciadaContemOPonto()
        Banco.Inicializa()
        Dim oBairro = NovoBairro("Bairro Centrais")
        Dim oCentral As New BOCentral With {.Nome = Unico("Central Centrais"), .Padrao = False, .Ativo = True}
        oCentral.Salva()
        Dim oRegiao As New BORegiao With {.CodCentral = oCentral.CodCentral, .Nome = "Região Centrais"}
        oRegiao.Salva()
        Dim oBase As New BOBase With {.Nome = Unico("Base Centrais"), .CodRegiao = oRegiao.CodRegiao, .CodBairro = oBairro.CodBairro, .Endereco = "Rua Centrais", .Numeral = "8", .Ativo = True}
        ' A 300 m radius around the marker at latitude -8.05, longitude -34.9.
        oBase.SetInfoGPS(New BOInfoGPS With {.raio = 300, .Marcador = New BOGPSCoordenada(-8.05, -34.9)})
        oBase.Salva()

        Dim oCarregada As New BOBase
        Assert.True(oCarregada.CarregaAK1(oBase.Nome))
        ' One thousandth of a degree of latitude is about 111 m, so -8.051 falls inside the
        ' radius. At -8.06 the point is about 1.1 km away and falls outside.
        Assert.True(oCarregada.Dentro(New BOGPSCoordenada(-8.051, -34.9)))
        Assert.False(oCarregada.Dentro(New BOGPSCoordenada(-8.06, -34.9)))
        ' Among the georeferenced bases of the neighbourhood's city, Single expects only this
        ' base.
        Assert.Equal(oBase.Nome, Assert.Single(BOBase.CarregaArray(New FiltroBase With {.CodCidade = oBairro.CodCidade, .InfoGPS = True})).Nome)
        Assert.Equal("Rua Centrais", DBControl.CarregaDT(String.Format("SELECT ENDERECO FROM BASES WHERE COD_BASE = {0}", oBase.CodBase), Nothing, eDatabases.DataWarehouse).Rows(0)(0))
        ' A georeference with neither radius nor polygon is refused.
        Dim oInvalida As New BOBase With {.Nome = Unico("Base Centrais"), .CodRegiao = oRegiao.CodRegiao, .CodBairro = oBairro.CodBairro, .Endereco = "Rua Centrais", .Numeral = "8", .Ativo = True}
        ' The marker alone, with neither radius nor polygon, makes Salva raise the
        ' invalid-georeference message.
        oInvalida.SetInfoGPS(New BOInfoGPS With {.Marcador = New BOGPSCoordenada(-8.05, -34.9)})
        Assert.Equal(ML.Valor("WGeorreferenciaInvalida"), Assert.Throws(Of ApplicationException)(Sub() oInvalida.Salva()).Message)
    End Sub

    <Fact>
    Public Sub ServicoDeApoioECidadesAtendidas()
        Banco.Inicializa()
        Dim oBairro = NovoBairro("Bairro Centrais")
        Dim oServico As New BOServicoApoio With {.Nome = Unico("Serviço Centrais"), .CodBairro = oBairro.CodBairro, .Endereco = "Rua Centrais", .Numeral = "8", .Telefone = "8133334444", .Ativo = True}
        oServico.Salva()
        ' Looking the service up by its name returns its code.
        Assert.Equal(oServico.CodServico, BOServicoApoio.RetornaCodServicoSelecionado(New FiltroServicoApoio With {.Nome = oServico.Nome}, Nothing))

        ' SalvaLista stores the service's list of cities, here the single city of the new
        ' neighbourhood.
        BOServicoApoioCidade.SalvaLista(oServico.CodServico.Value, New List(Of BOServicoApoioCidade) From {New BOServicoApoioCidade With {.CodCidade = oBairro.CodCidade}})
        Dim cidades = BOServicoApoioCidade.CarregaArray(New FiltroServicoApoioCidade With {.CodServico = oServico.CodServico})
        Assert.Equal(oBairro.CodCidade, Assert.Single(cidades).CodCidade)

        ' A service with its own attendance phone may not also have cities.
        Dim oCarregado As New BOServicoApoio
        oCarregado.Carrega(oServico.CodServico.Value)
        oCarregado.TelefoneAtendimento = "08001234"
        ' Once the service has cities, giving it an attendance phone makes Salva raise.
        Assert.Throws(Of ApplicationException)(Sub() oCarregado.Salva())

        Using oLista As New ListBox
            ' Listing by city yields one item per service, and the item's Value is the service's
            ' phone.
            BOServicoApoio.CarregaListaTelefone(oLista, New FiltroServicoApoio With {.CodCidade = oBairro.CodCidade})
            Dim oItem = Assert.Single(oLista.Items.Cast(Of SyleNia.ListItem)())
            Assert.Equal("8133334444", oItem.Value)
        End Using
    End Sub

    <Fact>
    Public Sub UnidadeComSuasSingulares()
        Banco.Inicializa()
        Dim sCodigo = Guid.NewGuid.ToString("N").Substring(0, 8)
        ' CodUnidade is the eight-character key given here. Cod is the code generated on save, and
        ' singulars point to it.
        Dim oUnidade As New BOUnidade With {.CodUnidade = sCodigo, .Nome = "Unidade Centrais", .Ativo = True}
        oUnidade.Salva()
        Dim oSingular As New BOSingular With {.Nome = Unico("Singular Centrais"), .CodExterno = "Centrais", .CodUnidade = oUnidade.Cod, .Ativo = True}
        oSingular.Salva()

        Dim oCarregada As New BOUnidade
        Assert.True(oCarregada.CarregaAK1(sCodigo))
        ' Loading the unit also loads its singulars, here just the one saved.
        Assert.Equal(oSingular.Nome, Assert.Single(oCarregada.Singulares).Nome)
        Assert.NotNull(oCarregada.UltimaAlteracao)
        Assert.Equal(sCodigo, DBControl.CarregaDT(String.Format("SELECT COD_UNIDADE FROM UNIDADES WHERE COD = {0}", oUnidade.Cod), Nothing, eDatabases.DataWarehouse).Rows(0)(0))
        Assert.Equal(oSingular.Nome, DBControl.CarregaDT(String.Format("SELECT NOME FROM SINGULARES WHERE COD_SINGULAR = {0}", oSingular.CodSingular), Nothing, eDatabases.DataWarehouse).Rows(0)(0))
    End Sub

    ''' <summary>
    ''' The first Valor2Texto call reads the central names. A central saved afterwards must still be
    ''' found by Valor2Texto.
    ''' </summary>
    <Fact>
    Public Sub CentralSalvaDepoisDaCargaDosNomesTemSeuNome()
        Banco.Inicializa()
        Dim oPrimeira As New BOCentral With {.Nome = Unico("Central Centrais"), .Padrao = False, .Ativo = True}
        oPrimeira.Salva()
        Assert.Equal(oPrimeira.Nome, BOCentral.Valor2Texto(oPrimeira.CodCentral.Value))
        Dim oNova As New BOCentral With {.Nome = Unico("Central Centrais"), .Padrao = False, .Ativo = True}
        oNova.Salva()
        Assert.Equal(oNova.Nome, BOCentral.Valor2Texto(oNova.CodCentral.Value))
    End Sub

    <Fact>
    Public Sub ServicosComEquipesDentroDeUmaTransacao()
        Banco.Inicializa()
        Dim oBairro = NovoBairro("Bairro Centrais")
        Dim oServico As New BOServicoApoio With {.Nome = Unico("Serviço Centrais"), .CodBairro = oBairro.CodBairro, .Endereco = "Rua Centrais", .Numeral = "8", .Telefone = "8133334444", .Ativo = True}
        oServico.Salva()
        ' The team comes from EquipesTests' helper and is then tied to this service before it is
        ' saved again.
        Dim oEquipe = EquipesTests.NovaEquipe(Unico("Centrais"))
        oEquipe.CodServicoApoio = oServico.CodServico
        oEquipe.Salva()

        ' The list is read inside a transaction on Producao, which is finished with True before
        ' the assertion.
        Dim Trans As Object = DBControl.CriaTransacao(eDatabases.Producao)
        Dim lstServicos = BOServicoApoio.CarregaListaServicosComEquipes(New FiltroServicoApoio With {.Nome = oServico.Nome}, 0, Trans)
        DBControl.FinalizaTransacao(Trans, True)
        Assert.Equal(oServico.CodServico, lstServicos.Single().CodServico)
    End Sub

    <Fact>
    Public Sub UnidadeAtivaRelidaContinuaAtiva()
        Banco.Inicializa()
        Dim sCodigo = Guid.NewGuid.ToString("N").Substring(0, 8)
        ' Saves without keeping a reference; reading back by code shows Ativo still True.
        Call New BOUnidade With {.CodUnidade = sCodigo, .Nome = "Unidade Ativa", .Ativo = True}.Salva()
        Dim oCarregada As New BOUnidade
        Assert.True(oCarregada.CarregaAK1(sCodigo))
        Assert.True(oCarregada.Ativo)
    End Sub

End Class
