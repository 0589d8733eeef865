''' <summary>
''' The performance log of timed processes, the purge of the mobile command log and the list of
''' database versions.
''' </summary>
Public Class DiagnosticoTests

    <Fact>
    Public Sub ProcessoCronometradoGravaSeuTempoSemAsPausas()
        Banco.Inicializa()
        Call New BOProcesso With {.Descricao = "Diagnostico Impressao", .Logar = True}.Salva()
        Dim bHabilita As Boolean = BOLogperformance.HabilitaLogs
        Try
            BOLogperformance.HabilitaLogs = True
            Dim oLog As New BOLogperformance("Diagnostico Impressao", 41, 4101)
            oLog.IniciaPausa()
            Threading.Thread.Sleep(1200)
            oLog.FinalizaPausa()
            oLog.MarcarFinalProcesso()

            ' The row is written by a background thread.
            Dim oFiltro As New FiltroLogperformance With {.Codprocesso = oLog.Codprocesso, .Sessao = 4101}
            Dim oGravados As BOLogperformance() = {}
            For i As Integer = 1 To 50
                oGravados = BOLogperformance.CarregaArray(oFiltro)
                If oGravados.Length > 0 Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.Equal(41, oGravados.Single().CodUsuario)
            Assert.InRange(oGravados(0).Miliseguntos.Value, 0L, 900L)
            Assert.Equal(Environment.MachineName, oGravados(0).Equipamento)
            Assert.Contains(Environment.MachineName, BOLogperformance.CarregaComputadores().Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Equipamento"))))

            ' The single run took at most 900 ms and Faixa1 is 1000. The grouped row for the
            ' session is expected to count it under Faixa1, with Quantidade 1.
            Dim dt = BOLogperformance.CarregaArrayAgrupado(New FiltroLogperformance With {.Sessao = 4101, .Faixa1 = 1000, .Faixa2 = 2000, .Faixa3 = 3000, .Faixa4 = 4000})
            Assert.Equal("Diagnostico Impressao", dt.Rows(0)("Processo"))
            Assert.Equal(1, CInt(dt.Rows(0)("Quantidade")))
            Assert.Equal(1, CInt(dt.Rows(0)("Faixa1")))

            ' A process that is not registered is timed but never saved.
            Assert.Null(New BOLogperformance("Diagnostico Desconhecido", 41, 4102).Codprocesso)
        Finally
            BOLogperformance.HabilitaLogs = bHabilita
        End Try
    End Sub

    <Fact>
    Public Sub ApagaLogsRemoveOsAntigosEOsDoComando100()
        Banco.Inicializa()
        Dim dtAgora As Date = BOMisc.DataHoraAtual()
        ' The days go to DataEnvio relative to now. Commands 1 and 2 are 10 and 9 days old, past
        ' the 5 passed to ApagaLogs; command 100 is dated today. Only command 3, dated today, is
        ' expected to survive.
        For Each oLinha In {(1, -10), (2, -9), (100, 0), (3, 0)}
            Call New BOLogSaphMovel With {.CodChamado = 4141, .CodComando = oLinha.Item1, .DataEnvio = dtAgora.AddDays(oLinha.Item2), .AparelhoId = "Diagnostico"}.Salva()
        Next

        ' ApagaLogs is given no call code, so it works over the whole table. Rows left by other
        ' tests can add to the count, hence >= rather than an exact 3.
        Assert.True(BOLogSaphMovel.ApagaLogs(5, 1000) >= 3)
        Dim oRestantes = BOLogSaphMovel.CarregaArray(New FiltroLogSaphMovel With {.CodChamado = 4141})
        Assert.Equal(3, oRestantes.Single().CodComando)
    End Sub

    <Fact>
    Public Sub VersoesDoBancoListadasPorFiltro()
        Banco.Inicializa()
        ' The version rows are written by the database update scripts, outside this code.
        DBControl.ExecuteSQL("INSERT INTO SAPH_VERSOESDB (Versao, arquivo, Descricao, DH, resultado) VALUES ('Diagnostico.1', 'Diagnostico_1.sql', 'Diagnostico versão', GETDATE(), 'OK')", eDatabases.Producao)
        ' The '%' acts as a wildcard, so the filter takes every version whose name starts with
        ' 'Diagnostico.'.
        Dim oVersoes = DBSaphVersoesdb.CarregaArray(New FiltroSaphVersoesdb With {.Versao = "Diagnostico.%"})
        Assert.Equal("Diagnostico_1.sql", oVersoes.Single().Arquivo)
        Assert.Equal("OK", oVersoes(0).Resultado)
        Assert.True(oVersoes(0).Dh.HasValue)
    End Sub

    <Fact>
    Public Sub VersaoRemovidaSemApagarAsOutras()
        Banco.Inicializa()
        For Each sVersao In {"Remocao.1", "Remocao.2"}
            DBControl.ExecuteSQL($"INSERT INTO SAPH_VERSOESDB (Versao, arquivo) VALUES ('{sVersao}', 'Remocao.sql')", eDatabases.Producao)
        Next
        Dim oVersao As New BOSaphVersoesdb
        Assert.True(oVersao.Carrega("Remocao.1"))
        oVersao.Remove()
        Dim oRestantes = DBSaphVersoesdb.CarregaArray(New FiltroSaphVersoesdb With {.Versao = "Remocao.%"})
        Assert.Equal("Remocao.2", oRestantes.Single().Versao)
    End Sub

End Class
