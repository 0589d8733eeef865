Imports System.Net

''' <summary>
''' Geocoding through the configured provider (GeoAPI, PARAMETROS of Producao.sql), road routes,
''' the caller's phone position and its log queue, against the HTTP stand-in.
''' </summary>
Public Class LocalizacaoTests

    <Fact>
    Public Sub PesquisaEPesquisaReversaPelaGeoAPI()
        Banco.Inicializa()

        Dim r = Geocoder.Pesquisa("Rua Barão de Jaguara", "1000", "Centro", "Campinas", "SP", "Brasil", False)
        Assert.Null(r.Erro)
        Assert.Equal(-22.905, r.Latitude.Value, 6)
        Assert.Equal(-47.059, r.Longitude.Value, 6)
        Assert.Equal(eGPSQualidade.Exato, r.Qualidade)

        Dim e = Geocoder.PesquisaReversa(-22.9031, -47.0629)
        Assert.Null(e.Erro)
        Assert.Equal("Rua Barão de Jaguara", e.Logradouro)
        Assert.Equal("1400", e.Numeral)
        Assert.Equal("Campinas", e.Cidade)
        Assert.Equal(-22.903, e.Latitude.Value, 6)
    End Sub

    <Fact>
    Public Sub EnderecoDesconhecidoDaOErroDoGeocoder()
        Banco.Inicializa()
        ' A street the town doesn't hold gives the town's position, imprecise; an unknown town and a point far
        ' from every address are the service's "not found", which the code turns into its messages.
        Assert.Equal(eGPSQualidade.Impreciso, Geocoder.Pesquisa("Rua Inexistente", "1", "Centro", "Campinas", "SP", "Brasil", False).Qualidade)
        Assert.Equal("Resposta da GeocAPI inválida ou desconhecida!", Geocoder.Pesquisa("Rua A", "1", "Centro", "Cidade Nenhuma", "SP", "Brasil", False).Erro)
        Dim reversa = Geocoder.PesquisaReversa(0, 0)
        Assert.Equal("Resposta da GeoAPI reversa inválida ou desconhecida!", reversa.Erro)
        Assert.Null(reversa.Logradouro)
    End Sub

    <Fact>
    Public Sub LimiteDiarioExcedidoRecusaAPesquisa()
        Banco.Inicializa()
        Dim hoje As Date = BOMisc.DataHoraAtual().Date
        Dim contador As New BOGeocoderContador
        Dim anteriores As Integer = If(contador.CarregaAK1(hoje), contador.Pesquisas.GetValueOrDefault, 0)
        Try
            ' Limit 1000 with a reserve of 50 for the data warehouse (Producao.sql): at 950 the DW is refused first.
            BOGeocoderContador.RegistraPesquisa(False, 949)
            Assert.False(Geocoder.ExcedeLimitePesquisa(True))
            BOGeocoderContador.RegistraPesquisa(False)
            Assert.True(Geocoder.ExcedeLimitePesquisa(True))
            Assert.False(Geocoder.ExcedeLimitePesquisa(False))

            BOGeocoderContador.RegistraPesquisa(False, 1000)
            Dim r = Geocoder.Pesquisa("Rua Barão de Jaguara", "1000", "Centro", "Campinas", "SP", "Brasil", False)
            Assert.Equal("O limite estipulado para consultas foi excedido!", r.Erro)
            Assert.Null(r.Latitude)
            Assert.Equal(0, Geocoder.PesquisasDisponiveis)
        Finally
            BOGeocoderContador.RegistraPesquisa(False, anteriores)
        End Try
    End Sub

    <Fact>
    Public Sub RotaDeCarroComDuracoesEDistancia()
        Banco.Inicializa()
        ' HERE's host is fixed in the code: this process sends it to the stand-in's /here.
        WebRequest.RegisterPrefix("https://router.hereapi.com/", New ParaStandIn("/here"))

        Dim rota = RouterHereV8.CalculaDistancia(-23.5, -46.6, -23.6, -46.7)

        Assert.False(String.IsNullOrEmpty(rota.Id))
        ' About 15.2 km in a straight line: the road is longer; traffic makes the trip slower than the typical one.
        Assert.InRange(rota.Distancia, 15200, 25000)
        Assert.True(rota.DuracaoMinima < rota.DuracaoMedia AndAlso rota.DuracaoMedia < rota.DuracaoImediata)
    End Sub

    <Fact>
    Public Async Function LocalizacaoDoTelefoneEFilaDeLog() As Task
        Banco.Inicializa()
        Dim contexto As New ContextoLogGtLoc
        contexto.IniciarGtLoc()
        Dim resposta = Await GtLoc.LocalizacaoTelefone("11987654321")
        contexto.FinalizarGtLoc(resposta)

        ' The latest position the API holds for the phone.
        Assert.Null(resposta.Erro)
        Assert.Equal(-23.5505, resposta.Latitude, 6)
        Assert.Equal(-46.6333, resposta.Longitude, 6)
        Assert.Equal(120.5, CDbl(resposta.Raio), 6)
        Assert.True(contexto.SucessoGtLoc)

        ' The queue writes what it is given every SAPHGtLocApiIntervaloProcessamentoLog seconds (1 in Producao.sql).
        Dim ligacao As Integer = New Random().Next(100000000, 999999999)
        Dim fila = ServicoFilaLogGTLoc.Instancia()
        fila.Iniciar()
        Try
            fila.AdicionarLog(New BOLogIntegracaoGTLoc With {.CodLigacao = ligacao, .NumeroTentativa = 1,
                .DtHrRequisicaoGtLoc = contexto.DtHrInicioGtLoc, .DtHrRetornoGtLoc = contexto.DtHrFimGtLoc, .SucessoGtLoc = contexto.SucessoGtLoc,
                .Latitude = CDec(resposta.Latitude), .Longitude = CDec(resposta.Longitude), .Raio = CDec(resposta.Raio), .Estacao = "Localizacao"})
            Dim limite = DateTime.Now.AddSeconds(15)
            While Logs(ligacao).Count = 0 AndAlso DateTime.Now < limite
                Await Task.Delay(200)
            End While
            Dim log = Logs(ligacao).Single()
            Assert.Equal(-23.5505D, log.Latitude.Value)
            Assert.True(log.SucessoGtLoc)
            Assert.Equal("Localizacao", log.Estacao)

            ' What is still queued at Encerrar is written then; what comes after it is dropped.
            fila.AdicionarLog(New BOLogIntegracaoGTLoc With {.CodLigacao = ligacao, .NumeroTentativa = 2})
            fila.Encerrar()
            fila.AdicionarLog(New BOLogIntegracaoGTLoc With {.CodLigacao = ligacao, .NumeroTentativa = 3})
            Assert.Equal(0, fila.ObterTamanhoFila())
            Assert.Equal({1, 2}, Logs(ligacao).Select(Function(x) x.NumeroTentativa.Value).OrderBy(Function(x) x))
        Finally
            fila.Encerrar()
        End Try
    End Function

    <Fact>
    Public Async Function TelefoneDesconhecidoDaOErroDaGtLocAPI() As Task
        Banco.Inicializa()
        Dim contexto As New ContextoLogGtLoc
        contexto.IniciarGtLoc()
        Dim resposta = Await GtLoc.LocalizacaoTelefone("11900000000")
        contexto.FinalizarGtLoc(resposta)

        Assert.Equal("Resposta da GtLocAPI inválida ou desconhecida!", resposta.Erro)
        Assert.False(contexto.SucessoGtLoc)
        Assert.Equal(resposta.Erro, contexto.ErroGtLoc)
    End Function

    <Fact>
    Public Sub PosicaoDoChamadoSalvaECarrega()
        Banco.Inicializa()
        Dim chamado As Integer = New Random().Next(100000000, 999999999)
        Dim posicao As New BOChamadoGtLoc With {.CodChamado = chamado, .Latitude = -8.1187, .Longitude = -34.9004, .Logradouro = "Rua da Aurora"}
        ' The radius is required, like the call and both coordinates.
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() posicao.Salva())
        Assert.Equal(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmChamadosGtLocRAIO")), ex.Message)

        posicao.Raio = 800
        posicao.Salva()
        Dim lida As New BOChamadoGtLoc
        Assert.True(lida.Carrega(posicao.CodChamadoGtLoc.Value))
        Assert.Equal(chamado, lida.CodChamado)
        Assert.Equal(-8.1187, lida.Latitude.Value, 6)
        Assert.Equal(800D, lida.Raio.Value)
        Assert.Equal("Rua da Aurora", BOChamadoGtLoc.CarregaList(New FiltroChamadoGtLoc With {.CodChamado = chamado}).Single().Logradouro)
    End Sub

    Private Shared Function Logs(ligacao As Integer) As List(Of BOLogIntegracaoGTLoc)
        Return BOLogIntegracaoGTLoc.CarregaList(New FiltroLogIntegracaoGTLoc With {.CodLigacao = ligacao})
    End Function

    ''' <summary>Sends the requests of an outside host that the code names to the stand-in, under the given path.</summary>
    Friend Class ParaStandIn
        Implements IWebRequestCreate

        Private ReadOnly _prefixo As String

        Public Sub New(prefixo As String)
            _prefixo = prefixo
        End Sub

        Public Function Create(uri As Uri) As WebRequest Implements IWebRequestCreate.Create
            Return WebRequest.CreateDefault(New Uri(BaseHttp & _prefixo & uri.PathAndQuery))
        End Function
    End Class

End Class
