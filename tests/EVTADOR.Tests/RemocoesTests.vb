''' <summary>
''' Removing a catalogue row leaves a tombstone for the mobile devices' sync; the purge deletes
''' the tombstones up to a date and keeps the later ones.
''' </summary>
Public Class RemocoesTests

    <Fact>
    Public Sub PurgaApagaRemocoesAteAData()
        Banco.Inicializa()
        Dim antiga As New BOApresentacao With {.Nome = "Remocoes Frasco", .Ativo = True}
        antiga.Salva()
        antiga.Remove()
        Dim um = MateriaisTests.NovaUnidade("Remocoes Grama", "g")
        um.Remove()
        Dim fabricante As New BOFabricante With {.Nome = "Remocoes Fábrica", .Ativo = True}
        fabricante.Salva()
        fabricante.Remove()
        Dim estoque = MateriaisTests.NovoEstoque("Remocoes Base")
        estoque.Remove()
        ' The pauses on each side of limite put the four earlier removals strictly before it and
        ' the removal of recente after it.
        Threading.Thread.Sleep(50)
        Dim limite = BOMisc.DataHoraAtual()
        Threading.Thread.Sleep(50)
        Dim recente As New BOApresentacao With {.Nome = "Remocoes Bisnaga", .Ativo = True}
        recente.Salva()
        recente.Remove()

        ' The lambda queries again on each call. CodApresentacaoI starts the range at antiga's
        ' code, so recente, saved later, is found too.
        Dim Apresentacoes = Function() BOApresentacaoRemocao.CarregaArray(New FiltroApresentacaoRemocao With {.CodApresentacaoI = antiga.CodApresentacao}).Select(Function(r) r.CodApresentacao.Value)
        Assert.Equal({antiga.CodApresentacao.Value, recente.CodApresentacao.Value}, Apresentacoes().OrderBy(Function(c) c))
        Assert.Single(BOUnidadeMetricaRemocao.CarregaArray(New FiltroUnidadeMetricaRemocao With {.CodUm = um.CodUm}))

        ' One RemoveAll with the cut-off purges the tombstones of all four catalogues. It drops
        ' antiga's tombstone and keeps recente's.
        BOMatRemocoes.RemoveAll(limite)
        Assert.Equal({recente.CodApresentacao.Value}, Apresentacoes())
        Assert.Empty(BOUnidadeMetricaRemocao.CarregaArray(New FiltroUnidadeMetricaRemocao With {.CodUm = um.CodUm}))
        Assert.Empty(BOFabricanteRemocao.CarregaArray(New FiltroFabricanteRemocao With {.CodFabricante = fabricante.CodFabricante}))
        Assert.Empty(BOEstoqueRemocao.CarregaArray(New FiltroEstoqueRemocao With {.CodEstoque = estoque.CodEstoque}))

        ' A purge always names its date.
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() BOApresentacaoRemocao.RemoveAll(New FiltroApresentacaoRemocao With {.CodApresentacao = recente.CodApresentacao}))
        Assert.Equal("Data hora é um filtro obrigatório.", ex.Message)
    End Sub

End Class
