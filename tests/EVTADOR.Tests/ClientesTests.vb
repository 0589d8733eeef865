''' <summary>
''' Health-plan clients (code, phones, flags and their care category), the import log and the
''' monthly closing.
''' </summary>
Public Class ClientesTests

    Private Shared Function NovoTipo(sNome As String, bPf As Boolean) As BOTipoCliente
        ' Pf marks a type whose clients are individuals. The second test shows that such clients
        ' need a birth date and a valid sex before Salva succeeds.
        Dim oTipo As New BOTipoCliente With {.Nome = sNome, .Pf = bPf, .Pj = False, .DireitoEscrita = False, .Ativo = True}
        oTipo.Salva()
        Return oTipo
    End Function

    <Fact>
    Public Sub ClienteNovoGanhaCodigoTelefoneECategoriaDaBandeira()
        Banco.Inicializa()
        Dim oCategoria As New BOCategoriaAtencao With {.Nome = "Clientes Ouro", .Ordem = 1, .Ativo = True}
        oCategoria.Salva()
        ' Posicao 3 ties this flag to the third character of a client's Bandeiras. CodCa names the
        ' care category that the flag leads to.
        Dim oBandeira As New BOBandeira With {.Nome = "Clientes Ouro", .Posicao = 3, .FlagOn = {1}, .CodCa = oCategoria.CodCA}
        oBandeira.Salva()

        ' "0010000000" has '1' only at the third character, the position of the flag above.
        Dim oCliente As New BOCliente With {.Nome = "Clientes Maria", .Bandeiras = "0010000000", .CodTipoCl = NovoTipo("Clientes Plano", False).CodTipoCl}
        Dim oTelefone As New BOTelefone With {.TipoTelefone = eTiposTelefones.Principal, .DDD = "81", .Numero = "33334444"}
        ' SalvaComComplementos saves the client with its addresses, none here, and its phones in
        ' one call. The phone can afterwards be found by the client's new code.
        oCliente.SalvaComComplementos(New List(Of BOEndereco), New List(Of BOTelefone) From {oTelefone})
        ' The code is the next free number.
        Assert.True(Integer.Parse(oCliente.CodCliente) > 0)
        Assert.Equal({"33334444"}, BOTelefone.CarregaLista(New FiltroTelefone With {.CodCliente = oCliente.CodCliente}).Select(Function(t) t.Numero).ToArray)

        ' The cache is cleared so that CarregaAK1Cache reads the client just saved.
        BOCliente.LimpaCache()
        Dim oLido As BOCliente = Nothing
        Assert.True(BOCliente.CarregaAK1Cache(New FiltroCliente With {.CodCliente = oCliente.CodCliente}, oLido))
        Assert.Equal("Clientes Maria", oLido.Nome)
        ' Position 3 of Bandeiras is on: the client is in that flag's care category.
        Assert.Equal(oCategoria.CodCA, oLido.DecideCategoriaAtencao().CodCA)
    End Sub

    <Fact>
    Public Sub ClientePessoaFisicaPedeNascimentoESexo()
        Banco.Inicializa()
        Dim oCliente As New BOCliente With {.Nome = "Clientes João", .Bandeiras = "0", .CodTipoCl = NovoTipo("Clientes Individual", True).CodTipoCl}
        ' The type is Pf and DataNasc is empty, so the first failure names the birth-date field.
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() oCliente.Salva())
        Assert.Equal(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmClientesColDATA_NASC")), ex.Message)
        oCliente.DataNasc = #5/1/1980#
        ' "X" is rejected with the WCampoSexo message.
        oCliente.Sexo = "X"
        ex = Assert.Throws(Of ApplicationException)(Sub() oCliente.Salva())
        Assert.Equal(ML.Valor("WCampoSexo"), ex.Message)
        ' The lower-case "m" passes the sex check.
        oCliente.Sexo = "m"
        oCliente.Salva()
        Assert.True(New BOCliente().CarregaAK1(oCliente.CodCliente))
    End Sub

    <Fact>
    Public Sub FechamentoDoMesContaInclusoesEExclusoesDaSingular()
        Banco.Inicializa()
        Dim oSingular As New BOSingular With {.Nome = "Clientes Singular", .CodExterno = "913", .CodUnidade = 913, .Ativo = True}
        oSingular.Salva()
        Dim oTipo = NovoTipo("Clientes Empresa", False)
        ' The three clients get inclusion and exclusion dates of 5 March, 20–28 March and 10
        ' January with no exclusion. Campo3 carries 913, the same number as the singular's
        ' CodUnidade.
        For Each aDatas As Date?() In {New Date?() {#3/5/2024#, Nothing}, New Date?() {#3/20/2024#, #3/28/2024#}, New Date?() {#1/10/2024#, Nothing}}
            Dim oCliente As New BOCliente With {.Nome = "Clientes Beneficiário", .Bandeiras = "0", .CodTipoCl = oTipo.CodTipoCl, .Campo3 = 913, .DataInclusao = aDatas(0), .DataExclusao = aDatas(1)}
            oCliente.Salva()
        Next

        Dim oFechamento As New BOFechamento With {.CodSingular = oSingular.CodSingular, .DataBase = #3/1/2024#, .Data = #4/1/2024#, .CodUsuario = 1}
        ' For base month March 2024, two inclusions fall in March (5th and 20th) and one exclusion
        ' (28th). That leaves the clients of 5 March and 10 January active, giving Total 2.
        ' AtualizaValores fills these counts before Salva.
        BOFechamento.AtualizaValores(oFechamento)
        Assert.Equal(2, oFechamento.Total)
        Assert.Equal(2, oFechamento.Inclusoes)
        Assert.Equal(1, oFechamento.Exclusoes)
        oFechamento.Salva()

        Dim oLog As New BOLogImportacao With {.CodSingular = oSingular.CodSingular, .CodUnidade = 913, .MesAno = #3/1/2024#, .NomeArquivo = "Clientes.txt",
            .QtdeAtualizados = 0, .QtdeErro = 0, .QtdeExcluidos = 1, .QtdeIncluidos = 2, .QtdeLidos = 3, .QtdeTotal = 3}
        oLog.Salva()
        ' The MES_ANO column shows a logged month as month/year, as in "03/2024".
        Assert.Contains("03/2024", BOLogImportacao.CarregaDTComboMesAno().Rows.Cast(Of DataRow).Select(Function(r) r("MES_ANO").ToString))
    End Sub

    <Fact>
    Public Sub BandeiraPesquisadaPeloNome()
        Banco.Inicializa()
        Dim oBandeira As New BOBandeira With {.Nome = "Clientes Prata", .Posicao = 9, .FlagOn = {1}}
        oBandeira.Salva()
        ' Finally removes the flag even when the assertion fails, so it does not outlive the test.
        Try
            Assert.Equal(oBandeira.CodBand, Assert.Single(BOBandeira.CarregaArray(New FiltroBandeira With {.Nome = "Clientes Prata"})).CodBand)
        Finally
            oBandeira.Remove()
        End Try
    End Sub

End Class
