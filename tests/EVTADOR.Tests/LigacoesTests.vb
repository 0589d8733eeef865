''' <summary>
''' The phone calls register (found by the PBX connection id) and the telephony log.
''' </summary>
Public Class LigacoesTests

    ''' <summary>
    ''' PrvCnn is stored as a string but looked up as a number by CarregaPrvCNN.
    ''' </summary>
    Private Shared Function NovaLigacao(sPrvCnn As String, dInicio As Date) As BOLigacao
        Dim oLigacao As New BOLigacao With {.Classificacao = 1, .HoraInicio = dInicio, .Ramal = "2001", .Sentido = 1, .Telefone = "8133334444", .PrvCnn = sPrvCnn, .TempoEspera = 2.5F}
        oLigacao.Salva()
        Return oLigacao
    End Function

    <Fact>
    Public Sub LigacaoEncontradaPeloIdDaCentralELogGravadoEApagado()
        Banco.Inicializa()
        Dim oLigacao = NovaLigacao("987654321", Now)
        Dim oLida As New BOLigacao
        ' The numeric id finds the call saved with the matching string PrvCnn.
        Assert.True(oLida.CarregaPrvCNN(987654321))
        Assert.Equal(oLigacao.CodLigacao, oLida.CodLigacao)
        Assert.Equal("8133334444", oLida.Telefone)

        ' The log row is written by a background thread.
        Dim oLog As New BOLogCSTA With {.Estacao = "Ligacoes", .IP = "127.0.0.1", .Ramal = 2001, .Extension = 2001, .CodUsuario = 1, .DHCliente = Now, .Mensagem = "Ligacoes MakeCall"}
        oLog.ExecutarSalvarAsync()
        ' The log is polled every 50 ms for up to 10 seconds. If the write never lands, the
        ' ApagaLogs assertion below fails.
        Dim Limite = Now.AddSeconds(10)
        While DBControl.CarregaDT("SELECT COD_LCSTA FROM LOG_CSTA WHERE MENSAGEM = 'Ligacoes MakeCall'", Nothing).Rows.Count = 0 AndAlso Now < Limite
            Threading.Thread.Sleep(50)
        End While
        ' Logs older than 0 days are all removed, up to the maximum asked for.
        Assert.True(BOLogCSTA.ApagaLogs(0, 100) >= 1)
        ' With 0 days, even the row just written counts as old and is removed.
        Assert.Equal(0, DBControl.CarregaDT("SELECT COD_LCSTA FROM LOG_CSTA WHERE MENSAGEM = 'Ligacoes MakeCall'", Nothing).Rows.Count)
    End Sub

    <Fact>
    Public Sub IdDaCentralSoValeParaLigacoesDoUltimoDia()
        Banco.Inicializa()
        ' A call two days old carrying the id is not found.
        NovaLigacao("555000111", Now.AddDays(-2))
        Assert.False(New BOLigacao().CarregaPrvCNN(555000111))
        ' A call five minutes old with the same id is found, and it is this newer one, not the old
        ' one.
        Dim oNova = NovaLigacao("555000111", Now.AddMinutes(-5))
        Dim oLida As New BOLigacao
        Assert.True(oLida.CarregaPrvCNN(555000111))
        Assert.Equal(oNova.CodLigacao, oLida.CodLigacao)
    End Sub

    ''' <summary>The opening screen with its cases, filtered by the state and by the country of the case's origin.</summary>
    <Fact>
    Public Sub AberturaComChamadoFiltradaPorEstadoEPais()
        Banco.Inicializa()
        Dim c = CenarioOperacao.Novo("LigacoesAbertura", eDireitos.AberturaChamadoSocorro)
        ' The case opened here gives the phone call a CodChamado, which the opening-screen query
        ' needs.
        Dim resposta = BOChamado.AbreChamado(c.DadosSocorro("Rita Abertura", "Dor no peito"))
        Assert.True(resposta.Sucesso, CenarioOperacao.Texto(resposta.Mensagens))
        Dim oLigacao As New BOLigacao With {.Classificacao = 1, .HoraInicio = Now, .Ramal = "2001", .Sentido = 1, .Telefone = "8133335555", .PrvCnn = "444000111", .CodChamado = resposta.CodChamado}
        oLigacao.Salva()
        Dim oCidade As New BOCidade
        ' The chain from neighbourhood to city to state yields both the state and the country
        ' codes for the filters.
        Assert.True(oCidade.Carrega(c.Bairro.CodCidade.Value))
        Dim oEstado As New BOEstado
        Assert.True(oEstado.Carrega(oCidade.CodEstado.Value))

        ' Each filter, one by state and one by country, must return exactly this call. Single
        ' throws on zero or several rows.
        For Each oFiltro In {New FiltroLigacao With {.CodEstado = oEstado.CodEstado}, New FiltroLigacao With {.CodPais = oEstado.CodPais}}
            Dim dt = BOLigacao.CarregaDTAbertura(oFiltro, IncluiChamado:=True)
            Assert.Equal(oLigacao.CodLigacao.Value, CInt(dt.Rows.Cast(Of DataRow).Single()("COD_LIGACAO")))
        Next
    End Sub

    <Fact>
    Public Sub LigacaoNovaSalvaComoCopiaGanhaCodigo()
        Banco.Inicializa()
        ' SaveAs True on a new call still inserts it and assigns CodLigacao.
        Dim oLigacao As New BOLigacao With {.Classificacao = 1, .HoraInicio = Now, .Ramal = "2001", .Sentido = 1, .Telefone = "8133336666", .PrvCnn = "333000111", .SaveAs = True}
        oLigacao.Salva()
        Dim oLida As New BOLigacao
        Assert.True(oLida.CarregaPrvCNN(333000111))
        Assert.Equal(oLida.CodLigacao, oLigacao.CodLigacao)
    End Sub

End Class
