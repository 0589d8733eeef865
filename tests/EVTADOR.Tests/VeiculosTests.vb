''' <summary>
''' Vehicles (with their trackers' last fix), ambulances, aircraft and their setups.
''' </summary>
Public Class VeiculosTests

    <Fact>
    Public Sub VeiculosComAUltimaLeituraGPSEOLinkDoMapa()
        Banco.Inicializa()
        Dim oVeiculo = EquipesTests.NovoVeiculo("E21A001", "E21-GPS-1")
        EquipesTests.NovoVeiculo("E21A002", "E21-GPS-2")
        EquipesTests.NovaEquipe("E21 Equipe", oVeiculo.CodVeiculo)
        GPSTests.Leitura("E21-GPS-1", Now.AddMinutes(-1))

        Dim dt = BOVeiculo.CarregaDTVeiculosStatusGPS(New FiltroVeiculo)
        Dim oComLeitura = dt.Select("PLACA = 'E21A001'").Single
        Assert.Equal("E21 Equipe", oComLeitura("Equipe"))
        Assert.Equal(Now.AddMinutes(-1), CDate(oComLeitura("UltimaLeituraGPS")), TimeSpan.FromSeconds(5))
        Assert.StartsWith("https://maps.google.com/maps?q=-8.05", CStr(oComLeitura("URLDireta")))
        Assert.Contains(",-34.9", CStr(oComLeitura("URLDireta")))
        ' A vehicle whose tracker never reported keeps an empty reading and link.
        Dim oSemLeitura = dt.Select("PLACA = 'E21A002'").Single
        Assert.Equal(DBNull.Value, oSemLeitura("UltimaLeituraGPS"))
        Assert.Equal("", oSemLeitura("URLDireta"))
        Assert.Equal("", oSemLeitura("Equipe"))
    End Sub

    <Fact>
    Public Sub VeiculoDeUmaEquipeNaoPodeSerDesativado()
        Banco.Inicializa()
        Dim oVeiculo = EquipesTests.NovoVeiculo("E21B001")
        EquipesTests.NovaEquipe("E21 Desativa", oVeiculo.CodVeiculo)
        oVeiculo.CarregaAK1("E21B001")
        oVeiculo.Ativo = False
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() oVeiculo.Salva())
        Assert.Contains("E21B001", ex.Message)
        Assert.True(oVeiculo.Carrega(oVeiculo.CodVeiculo.Value))
        Assert.True(oVeiculo.Ativo)
    End Sub

    <Fact>
    Public Sub AmbulanciasEAeronavesComSuasConfiguracoes()
        Banco.Inicializa()
        Dim oPais As New BOPais With {.Nome = "País E21", .Ativo = True}
        oPais.Salva()
        Dim oEstado As New BOEstado With {.CodPais = oPais.CodPais, .Nome = "Estado E21", .UF = "PE", .Ativo = True}
        oEstado.Salva()
        Dim oCidade As New BOCidade With {.CodEstado = oEstado.CodEstado, .Nome = "Cidade E21", .Ativo = True}
        oCidade.Salva()
        Dim oAmbulancia As New BOAmbulancia With {.CodCidade = oCidade.CodCidade, .Nome = "E21 Ambulância", .Telefone = "8133334444", .Ativo = True}
        oAmbulancia.Salva()
        ' A state's list names each ambulance under its city.
        Dim oLista As New ListBox
        BOAmbulancia.CarregaListaAK1(oLista, New FiltroAmbulancia With {.CodEstado = oEstado.CodEstado})
        Assert.Equal("Cidade E21\E21 Ambulância", oLista.Items.Cast(Of SyleNia.ListItem).Single.Text)

        Dim oEmpresa As New BOTransporteAereo With {.Nome = "E21 Táxi Aéreo", .Telefone = "8133335555", .Ativo = True}
        oEmpresa.Salva()
        Assert.True(oEmpresa.CarregaAK1("E21 Táxi Aéreo"))
        Dim oAeronave As New BOAeronave With {.CodTranspAereo = oEmpresa.CodTranspAereo, .Nome = "E21 PR-ABC", .Ativo = True}
        oAeronave.Salva()
        Dim oSetup As New BOSetupAeronave With {.CodNave = oAeronave.CodNave, .Nome = "E21 UTI aérea", .CargaMax = 450, .Lotacao = 4, .Ativo = True}
        oSetup.Salva()

        Dim oLida As New BOSetupAeronave
        Assert.True(oLida.Carrega(oSetup.CodSetup.Value))
        Assert.Equal("E21 PR-ABC", oLida.Aeronave.Nome)
        Assert.Equal("E21 Táxi Aéreo", oLida.Aeronave.TransporteAereo.Nome)
        ' An aircraft needs its operator.
        Assert.Throws(Of ApplicationException)(Sub() Call New BOAeronave With {.Nome = "E21 PR-XYZ", .Ativo = True}.Salva())
    End Sub

End Class
