''' <summary>
''' Operational regions, the neighbourhoods they cover and their map polygons.
''' </summary>
Public Class RegioesTests

    Private Shared Function NovaRegiao(sNome As String) As BORegiao
        Dim oCentral As New BOCentral With {.Nome = "Central " & sNome, .Padrao = False, .Ativo = True}
        oCentral.Salva()
        Dim oRegiao As New BORegiao With {.CodCentral = oCentral.CodCentral, .Nome = sNome}
        oRegiao.Salva()
        Return oRegiao
    End Function

    ''' <summary>A square of about 1.1 km around (-8.05, -34.90).</summary>
    Private Shared Function Quadrado() As BOInfoGPS
        Dim oInfo As New BOInfoGPS
        For Each p In {(-8.045, -34.905), (-8.045, -34.895), (-8.055, -34.895), (-8.055, -34.905)}
            oInfo.pontos.Add(New BOGPSCoordenada(p.Item1, p.Item2))
        Next
        oInfo.Marcador = New BOGPSCoordenada(-8.05, -34.9)
        Return oInfo
    End Function

    <Fact>
    Public Sub PontoDentroDoPoligonoDaRegiao()
        Banco.Inicializa()
        Dim oRegiao = NovaRegiao("Zona Sul Regioes " & Guid.NewGuid.ToString("N").Substring(0, 8))
        BORegiaoMapa.SalvaMapasRegiao(oRegiao.CodRegiao.Value, New List(Of BOInfoGPS) From {Quadrado()})

        Dim oMapa = Assert.Single(BORegiaoMapa.CarregaArray(New FiltroRegiaoMapa With {.CodRegiao = oRegiao.CodRegiao}))
        Assert.Equal(oRegiao.Nome, oMapa.Regiao.Nome)
        Assert.Equal(4, oMapa.InfoGPS.pontos.Count)
        Assert.True(oMapa.Dentro(New BOGPSCoordenada(-8.048, -34.902)))
        Assert.False(oMapa.Dentro(New BOGPSCoordenada(-8.058, -34.902)))

        ' Saving the region's maps again replaces them.
        BORegiaoMapa.SalvaMapasRegiao(oRegiao.CodRegiao.Value, New List(Of BOInfoGPS))
        Assert.Empty(BORegiaoMapa.CarregaArray(New FiltroRegiaoMapa With {.CodRegiao = oRegiao.CodRegiao}))
    End Sub

    <Fact>
    Public Sub BairroLigadoARegiao()
        Banco.Inicializa()
        Dim oBairro = NovoBairro("Boa Viagem Regioes")
        Dim oSul = NovaRegiao("Sul Regioes " & Guid.NewGuid.ToString("N").Substring(0, 8))
        Dim oNorte = NovaRegiao("Norte Regioes " & Guid.NewGuid.ToString("N").Substring(0, 8))
        Assert.Null(BORegiao.RetornaPrimeiraRegiao(oBairro.CodBairro.Value))

        BORegiaoLocal.SalvaListaCodBairro(New List(Of Integer) From {oSul.CodRegiao.Value}, oBairro.CodBairro.Value)
        Assert.Equal(oSul.Nome, BORegiao.RetornaPrimeiraRegiao(oBairro.CodBairro.Value).Nome)
        Dim sNome As String = Nothing
        Assert.Equal(oSul.CodRegiao, BORegiao.RetornaRegiao(oBairro.CodBairro.Value, sNome))
        Assert.Equal(oSul.Nome.ToUpper, sNome)

        ' A new list moves the neighbourhood: the link to the region left out is removed, here and in the DW.
        BORegiaoLocal.SalvaListaCodBairro(New List(Of Integer) From {oNorte.CodRegiao.Value}, oBairro.CodBairro.Value)
        Dim regioes = BORegiaoLocal.CarregaListaFKCodBairro(oBairro.CodBairro.Value, True, Nothing)
        Assert.Equal(CStr(oNorte.CodRegiao), Assert.Single(regioes).Value)
        Dim dw = DBControl.CarregaDT(String.Format("SELECT COD_REGIAO FROM REGIOES_LOCAIS WHERE COD_BAIRRO = {0}", oBairro.CodBairro), Nothing, eDatabases.DataWarehouse)
        Assert.Equal(oNorte.CodRegiao, CInt(Assert.Single(dw.Rows.Cast(Of DataRow)())(0)))
        Assert.Contains(oBairro.Nome, BORegiaoLocal.CarregaListaFKCodRegiao(oNorte.CodRegiao.Value, True, New FiltroRegiaoLocal With {.CodCidade = oBairro.CodCidade}).Select(Function(i) i.Text))

        ' The region tree: the region's cities, then the city's neighbourhoods in that region.
        Using oArvore As New TreeView
            Dim oNodoRegiao = oArvore.Nodes.Add(CStr(oNorte.CodRegiao), oNorte.Nome)
            oNodoRegiao.Name = CStr(oNorte.CodRegiao)
            BORegiaoLocal.CarregaNodoRegioes(oNodoRegiao, oNorte.CodRegiao, 2, Nothing)
            Dim oNodoCidade = Assert.Single(oNodoRegiao.Nodes.Cast(Of TreeNode)())
            Assert.Equal(CStr(oBairro.CodCidade), oNodoCidade.Name)
            Assert.Equal("...", oNodoCidade.Nodes(0).Text)
            BORegiaoLocal.CarregaNodoRegioes(oNodoCidade, oBairro.CodCidade, 3, Nothing)
            Assert.Equal(oBairro.Nome, Assert.Single(oNodoCidade.Nodes.Cast(Of TreeNode)()).Text)
        End Using
    End Sub

    <Fact>
    Public Sub CirculoEDistanciaDoInfoGPS()
        ' With fewer than three points the place is its marker and radius; the edge counts as inside.
        Dim oCirculo As New BOInfoGPS With {.raio = 500, .Marcador = New BOGPSCoordenada(-8.05, -34.9)}
        Assert.True(oCirculo.Valido)
        Assert.True(oCirculo.Dentro(New BOGPSCoordenada(-8.053, -34.9)))
        Assert.False(oCirculo.Dentro(New BOGPSCoordenada(-8.06, -34.9)))
        Assert.InRange(BOInfoGPS.DistanciaEntreDoisPontosEmMetros(New BOGPSCoordenada(-8.05, -34.9), New BOGPSCoordenada(-8.06, -34.9)), 1110, 1114)
        ' A polygon point more than 2 km from the marker is never inside.
        Dim oGrande As New BOInfoGPS With {.Marcador = New BOGPSCoordenada(-8.0, -34.9)}
        For Each p In {(-7.9, -35.0), (-7.9, -34.8), (-8.1, -34.8), (-8.1, -35.0)}
            oGrande.pontos.Add(New BOGPSCoordenada(p.Item1, p.Item2))
        Next
        Assert.False(oGrande.Dentro(New BOGPSCoordenada(-8.05, -34.9)))
        ' Serialize and Deserialize keep the polygon.
        Dim oCopia = BOInfoGPS.Deserialize(BOInfoGPS.Serialize(Quadrado()))
        Assert.Equal(-34.895, oCopia.pontos(1).GpsLong)
        Assert.Equal(-8.05, oCopia.Marcador.GpsLat)
    End Sub

    <Fact>
    Public Sub DistanciaAArestaDoPoligono()
        ' Level with the middle of the square's west edge and 0.005° west of it: about 553 m to
        ' the edge itself, not to a corner.
        Assert.InRange(Quadrado().DistanciaDeUmPonto(New BOGPSCoordenada(-8.05, -34.91)), 540, 565)
    End Sub

    <Fact>
    Public Sub LigacoesDaRegiaoFiltradasPorEstado()
        Banco.Inicializa()
        Dim oBairro = NovoBairro("Pina Regioes")
        Dim oRegiao = NovaRegiao("Leste Regioes " & Guid.NewGuid.ToString("N").Substring(0, 8))
        BORegiaoLocal.SalvaListaCodBairro(New List(Of Integer) From {oRegiao.CodRegiao.Value}, oBairro.CodBairro.Value)

        ' The list of links has no cities join, so the state goes through the neighbourhoods.
        Dim oLigacao = Assert.Single(BORegiaoLocal.CarregaLista(New FiltroRegiaoLocal With {.CodEstado = oBairro.Cidade.CodEstado}))
        Assert.Equal(oBairro.CodBairro, oLigacao.CodBairro)
    End Sub

End Class
