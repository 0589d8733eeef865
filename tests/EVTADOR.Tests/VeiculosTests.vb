''' <summary>
''' Vehicles (with their trackers' last fix), ambulances, aircraft and their setups.
''' </summary>
Public Class VeiculosTests

    <Fact>
    Public Sub VeiculosComAUltimaLeituraGPSEOLinkDoMapa()
        ' Select(...).Single below throws if a plate occurs twice, so each test here uses plates
        ' of its own.
        Banco.Inicializa()
        ' The second argument is the same text later given to GPSTests.Leitura, which is how the
        ' reading is tied to this vehicle; the second vehicle gets no reading.
        Dim oVeiculo = EquipesTests.NovoVeiculo("VEICA001", "Veiculos-GPS-1")
        EquipesTests.NovoVeiculo("VEICA002", "Veiculos-GPS-2")
        EquipesTests.NovaEquipe("Veiculos Equipe", oVeiculo.CodVeiculo)
        GPSTests.Leitura("Veiculos-GPS-1", Now.AddMinutes(-1))

        Dim dt = BOVeiculo.CarregaDTVeiculosStatusGPS(New FiltroVeiculo)
        Dim oComLeitura = dt.Select("PLACA = 'VEICA001'").Single
        Assert.Equal("Veiculos Equipe", oComLeitura("Equipe"))
        ' Now is read again here, so a five-second tolerance absorbs the time elapsed since the
        ' reading was recorded.
        Assert.Equal(Now.AddMinutes(-1), CDate(oComLeitura("UltimaLeituraGPS")), TimeSpan.FromSeconds(5))
        ' Only the start of each coordinate is checked, so more decimal digits in the link still
        ' pass.
        Assert.StartsWith("https://maps.google.com/maps?q=-8.05", CStr(oComLeitura("URLDireta")))
        Assert.Contains(",-34.9", CStr(oComLeitura("URLDireta")))
        ' A vehicle whose tracker never reported keeps an empty reading and link.
        Dim oSemLeitura = dt.Select("PLACA = 'VEICA002'").Single
        Assert.Equal(DBNull.Value, oSemLeitura("UltimaLeituraGPS"))
        Assert.Equal("", oSemLeitura("URLDireta"))
        Assert.Equal("", oSemLeitura("Equipe"))
    End Sub

    <Fact>
    Public Sub VeiculoDeUmaEquipeNaoPodeSerDesativado()
        Banco.Inicializa()
        Dim oVeiculo = EquipesTests.NovoVeiculo("VEICB001")
        EquipesTests.NovaEquipe("Veiculos Desativa", oVeiculo.CodVeiculo)
        ' Reloads the row by plate so the flag change starts from the stored state after the team
        ' was created.
        oVeiculo.CarregaAK1("VEICB001")
        oVeiculo.Ativo = False
        ' Deactivating a vehicle that a team uses must fail, with the plate in the message.
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() oVeiculo.Salva())
        Assert.Contains("VEICB001", ex.Message)
        ' Reloading from the database shows Ativo still True, so the rejected save wrote nothing.
        Assert.True(oVeiculo.Carrega(oVeiculo.CodVeiculo.Value))
        Assert.True(oVeiculo.Ativo)
    End Sub

    <Fact>
    Public Sub AmbulanciasEAeronavesComSuasConfiguracoes()
        Banco.Inicializa()
        ' Country, state and city are saved in turn because each child takes the code its parent
        ' gets on Salva.
        Dim oPais As New BOPais With {.Nome = "País Veiculos", .Ativo = True}
        oPais.Salva()
        Dim oEstado As New BOEstado With {.CodPais = oPais.CodPais, .Nome = "Estado Veiculos", .UF = "PE", .Ativo = True}
        oEstado.Salva()
        Dim oCidade As New BOCidade With {.CodEstado = oEstado.CodEstado, .Nome = "Cidade Veiculos", .Ativo = True}
        oCidade.Salva()
        Dim oAmbulancia As New BOAmbulancia With {.CodCidade = oCidade.CodCidade, .Nome = "Veiculos Ambulância", .Telefone = "8133334444", .Ativo = True}
        oAmbulancia.Salva()
        ' A state's list names each ambulance under its city.
        Dim oLista As New ListBox
        ' Filtering by state code reaches the ambulance through its city; the item text joins city
        ' and ambulance name with a backslash.
        BOAmbulancia.CarregaListaAK1(oLista, New FiltroAmbulancia With {.CodEstado = oEstado.CodEstado})
        Assert.Equal("Cidade Veiculos\Veiculos Ambulância", oLista.Items.Cast(Of SyleNia.ListItem).Single.Text)

        Dim oEmpresa As New BOTransporteAereo With {.Nome = "Veiculos Táxi Aéreo", .Telefone = "8133335555", .Ativo = True}
        oEmpresa.Salva()
        Assert.True(oEmpresa.CarregaAK1("Veiculos Táxi Aéreo"))
        Dim oAeronave As New BOAeronave With {.CodTranspAereo = oEmpresa.CodTranspAereo, .Nome = "Veiculos PR-ABC", .Ativo = True}
        oAeronave.Salva()
        Dim oSetup As New BOSetupAeronave With {.CodNave = oAeronave.CodNave, .Nome = "Veiculos UTI aérea", .CargaMax = 450, .Lotacao = 4, .Ativo = True}
        oSetup.Salva()

        Dim oLida As New BOSetupAeronave
        ' Loading the setup by code also fills Aeronave and, through it, TransporteAereo.
        Assert.True(oLida.Carrega(oSetup.CodSetup.Value))
        Assert.Equal("Veiculos PR-ABC", oLida.Aeronave.Nome)
        Assert.Equal("Veiculos Táxi Aéreo", oLida.Aeronave.TransporteAereo.Nome)
        ' An aircraft needs its operator.
        Assert.Throws(Of ApplicationException)(Sub() Call New BOAeronave With {.Nome = "Veiculos PR-XYZ", .Ativo = True}.Salva())
    End Sub

    <Fact>
    Public Sub StatusGPSSoDosVeiculosDoFiltro()
        Banco.Inicializa()
        EquipesTests.NovoVeiculo("VEICG001", "Veiculos-GPS-G1")
        EquipesTests.NovoVeiculo("VEICG002", "Veiculos-GPS-G2")
        Dim dt = BOVeiculo.CarregaDTVeiculosStatusGPS(New FiltroVeiculo With {.Placa = "VEICG001"})
        ' The expected array fixes both count and order, so the other vehicle must be absent.
        Assert.Equal({"VEICG001"}, dt.Rows.Cast(Of DataRow).Select(Function(x) CStr(x("PLACA"))))
    End Sub

    <Fact>
    Public Sub VeiculoAlteradoDepoisDeSalvoOuCarregado()
        Banco.Inicializa()
        Dim oVeiculo = EquipesTests.NovoVeiculo("VEICS001")
        oVeiculo.Modelo = "Sprinter"
        oVeiculo.Salva()
        Dim oLido As New BOVeiculo
        Assert.True(oLido.CarregaAK1("VEICS001"))
        Assert.Equal("Sprinter", oLido.Modelo)
        oLido.Marca = "Mercedes"
        oLido.Salva()
        ' The first object reloads what the second saved, so an object already saved once can be
        ' loaded, changed and saved again.
        Assert.True(oVeiculo.Carrega(oLido.CodVeiculo.Value))
        Assert.Equal("Mercedes", oVeiculo.Marca)
    End Sub

    <Fact>
    Public Sub VeiculoNovoSalvoComoCopiaGanhaCodigo()
        Banco.Inicializa()
        ' A new vehicle saved with SaveAs set still gets a code, which must equal the code found
        ' by plate.
        Dim oVeiculo As New BOVeiculo With {.Placa = "VEICC001", .CodCentral = 1, .Tipo = "USA", .Ativo = True, .SaveAs = True}
        oVeiculo.Salva()
        Dim oLido As New BOVeiculo
        Assert.True(oLido.CarregaAK1("VEICC001"))
        Assert.Equal(oLido.CodVeiculo, oVeiculo.CodVeiculo)
    End Sub

End Class
