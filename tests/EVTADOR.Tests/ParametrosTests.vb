''' <summary>
''' System parameters: global with a default for every central, per station, per team and per
''' service, each level falling back to the general value.
''' </summary>
Public Class ParametrosTests

    <Fact>
    Public Sub CadaNivelUsaOProprioValorOuOPadrao()
        Banco.Inicializa()
        Dim oParametro As New BOParametro With {.TipoParametro = eParametros.OperadoraLongaDistancia, .Nome = "Parametros Operadora", .Especifico = True, .TipoValor = eTiposValorParametro.Texto, .ValorString = "21"}
        oParametro.Salva()
        ' A central without its own row gets the default one, as its own.
        Dim oLido As New BOParametro
        Assert.True(oLido.CarregaAK1(eParametros.OperadoraLongaDistancia, 34))
        Assert.Null(oLido.CodParametro)
        Assert.Equal(34, oLido.CodCentral)
        Assert.Equal("21", BOParametro.ExtraiValorString(eParametros.OperadoraLongaDistancia, 34))

        ' Station: the global row (empty station) and the station's own row.
        For Each aValor In {({"", 1}), ({"Parametros-PC01", 2})}
            Dim oEstacao As New BOParametroEstacao With {.Estacao = aValor(0), .Nome = "Parametros Ramal", .TipoParametro = 3401, .TipoValor = eTiposValorParametro.Inteiro, .Unico = False, .ValorInt = aValor(1)}
            oEstacao.Salva()
        Next
        Assert.Equal(2, BOParametroEstacao.CarregaArrayValoresEstacao("Parametros-PC01").Single(Function(p) p.TipoParametro = 3401).ValorInt)
        Assert.Equal(1, BOParametroEstacao.CarregaArrayValoresEstacao("Parametros-PC02").Single(Function(p) p.TipoParametro = 3401).ValorInt)

        ' Team: the global row (no team) and team 3415's own row.
        For Each aValor In {New Integer?() {Nothing, 10}, New Integer?() {3415, 20}}
            Dim oEquipe As New BOParametroEquipe With {.CodEquipe = aValor(0), .Nome = "Parametros Raio", .TipoParametro = 3402, .TipoValor = eTiposValorParametro.Inteiro, .Unico = False, .ValorInt = aValor(1)}
            oEquipe.Salva()
        Next
        Assert.Equal(20, BOParametroEquipe.CarregaArrayValoresEquipe(3415).Single(Function(p) p.TipoParametro = 3402).ValorInt)
        Assert.Equal(10, BOParametroEquipe.CarregaArrayValoresEquipe(3416).Single(Function(p) p.TipoParametro = 3402).ValorInt)

        ' Service: a central and service without their own row get the general one, in their scope.
        Dim oServico As New BOParametroServico With {.TipoParametro = BOParametroServico.eTiposParametro.GravidadeObrigatoria, .Nome = "Parametros Gravidade", .TipoValor = BOParametroServico.eTiposValor.Bit, .ValorBit = True}
        oServico.Salva()
        Dim oServicoLido As New BOParametroServico
        Assert.True(oServicoLido.CarregaAK1(BOParametroServico.eTiposParametro.GravidadeObrigatoria, 34, 5, Nothing))
        Assert.True(oServicoLido.ValorBit)
        Assert.Equal({34, 5}, {oServicoLido.CodCentral.Value, oServicoLido.CodServico.Value})
        Assert.Null(oServicoLido.CodPS)
    End Sub

    <Fact>
    Public Sub ParametroSoGuardaOValorDoSeuTipo()
        Banco.Inicializa()
        Dim oParametro As New BOParametro With {.TipoParametro = eParametros.TRUEMessage, .Nome = "Parametros Mensagem", .Especifico = False, .TipoValor = eTiposValorParametro.Bit, .ValorBit = True, .ValorInt = 1}
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() oParametro.Salva())
        Assert.Equal("EP: Tipo de Parâmetro Bit contém valores em colunas de outros tipos.", ex.Message)
        Assert.False(New BOParametro().CarregaAK1(eParametros.TRUEMessage))
    End Sub

    <Fact>
    Public Sub ValorUnicoDaEquipeIgualAoGlobalERecusado()
        Banco.Inicializa()
        Dim oGlobal As New BOParametroEquipe With {.Nome = "Parametros Canal", .TipoParametro = 3403, .TipoValor = eTiposValorParametro.Inteiro, .Unico = True, .ValorInt = 7}
        oGlobal.Salva()
        ' The same value for a team clashes with the global row, which has no team.
        Dim oEquipe As New BOParametroEquipe With {.CodEquipe = 3415, .Nome = "Parametros Canal", .TipoParametro = 3403, .TipoValor = eTiposValorParametro.Inteiro, .Unico = True, .ValorInt = 7}
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() oEquipe.Salva())
        Assert.StartsWith("Este valor de parâmetro já está cadastrado", ex.Message)
    End Sub

    ''' <summary>The stations of a parameter, up to a maximum; the empty station is the global entry.</summary>
    <Fact>
    Public Sub ListaDeEstacoesLimitadaComEntradaGlobal()
        Banco.Inicializa()
        For Each sEstacao In {"Parametros-PC03", ""}
            Dim oEstacao As New BOParametroEstacao With {.Estacao = sEstacao, .Nome = "Parametros Lista", .TipoParametro = 3404, .TipoValor = eTiposValorParametro.Inteiro, .Unico = False, .ValorInt = 1}
            oEstacao.Salva()
        Next
        Using oLista As New ListBox
            BOParametroEstacao.CarregaListaEstacoes(oLista, New FiltroParametroEstacao With {.TipoParametro = 3404}, 10)
            Assert.Equal({ML.Valor("wPadroesGLobais"), "Parametros-PC03"}, oLista.Items.Cast(Of Object).Select(Function(i) i.ToString()))
        End Using
    End Sub

End Class
