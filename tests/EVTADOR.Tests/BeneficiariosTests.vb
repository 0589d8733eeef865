Imports EVTADOR.BeneficiariosIntegracao

''' <summary>
''' The health plan's beneficiaries from the Sensedia API (HTTP stand-in), the simulated members, the Oracle
''' base (not reachable here) and the signed link to the client page.
''' </summary>
Public Class BeneficiariosTests

    <Fact>
    Public Sub PesquisaEDetalhesPelaAPISensedia()
        Banco.Inicializa()
        BOSAPHInteroperacao.Recurso = eSAPHRecursos.UsaSensedia
        ' Flags (BANDEIRAS) that the API's modules and plans switch on, by name and position.
        Dim bandeiras = {New BOBandeira With {.Nome = "Área Protegida", .Posicao = 2, .FlagOn = {1}},
                         New BOBandeira With {.Nome = "Cooperado", .Posicao = 4, .FlagOn = {1}},
                         New BOBandeira With {.Nome = "Individual", .Posicao = 7, .FlagOn = {1}}}
        Try
            For Each b In bandeiras
                b.Salva()
            Next
            Assert.Equal(eTipoChave.CPF, TipoChave)

            ' One item a card, its value the card.
            Dim itens = PesquisarBeneficiarios(New FiltroPesquisaBeneficiario With {.Nome = "maria", .MaxRegistros = 10})
            Assert.Equal({"Maria Aparecida Souza (0032000012345678)", "Maria Aparecida Souza (0032000087654321)"}, itens.Select(Function(x) x.ToString()))
            Assert.Equal("12345678909", ObterCpfPorCarteira("0032000087654321"))

            Dim maria = ObterDetalhesBeneficiario("0032000087654321")
            Assert.Equal("0032000087654321", maria.Cliente.CodCliente)
            Assert.Equal("F", maria.Cliente.Sexo)
            Assert.Equal("Campinas", ObterPrimeiroEndereco(maria).CidadeStr)
            ' Phones only (no e-mail): the mobile split into DDD and number, the short number without DDD.
            Assert.Equal({"19|998765432|3", "|32321010|1"}, maria.Telefones.Select(Function(t) $"{t.DDD}|{t.Numero}|{t.TipoTelefone}"))
            Assert.Equal(2, ObterDataTableTelefones(maria).Rows.Count)

            ' Found by phone, with details: protected area, cooperative member and an "Individual" plan.
            Dim joao = PesquisarBeneficiariosComDetalhes("98888-7777").Single()
            Assert.Equal("98765432100", joao.Cliente.CpfCnpj)
            Assert.Equal("0101001000", joao.Cliente.Bandeiras)
        Finally
            For Each b In bandeiras.Where(Function(x) x.CodBand.HasValue)
                b.Remove()
            Next
            BOSAPHInteroperacao.Recurso = eSAPHRecursos.UsaSAPHDB
        End Try
    End Sub

    <Fact>
    Public Sub FonteDosBeneficiariosSegueORecurso()
        Banco.Inicializa()
        Try
            ' Without a criterion the API is not asked.
            BOSAPHInteroperacao.Recurso = eSAPHRecursos.UsaSensedia
            Dim ex = Assert.Throws(Of ApplicationException)(Function() PesquisarBeneficiarios(New FiltroPesquisaBeneficiario With {.MaxRegistros = 10}))
            Assert.Equal("Por favor, informe pelo menos um critério de pesquisa (matrícula, nome ou telefone).", ex.InnerException.Message)

            ' The simulated members answer first, valued by CPF.
            BOSAPHInteroperacao.ModoSimulado = True
            Assert.Equal("Maria Simulada Teste (00000000022)", PesquisarBeneficiarios(New FiltroPesquisaBeneficiario With {.Nome = "maria"}).Single().ToString())
            BOSAPHInteroperacao.ModoSimulado = False

            ' The Oracle member base can't be reached here: the code's own connection message.
            BOSAPHInteroperacao.Recurso = eSAPHRecursos.UsaBeneficiarioORACLE
            Assert.Equal(eTipoChave.CodCliente, TipoChave)
            ex = Assert.Throws(Of ApplicationException)(Function() PesquisarBeneficiarios(New FiltroPesquisaBeneficiario With {.Nome = "maria"}))
            Assert.Equal(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCLIENTESOLEDBSingular")), ex.Message)

            BOSAPHInteroperacao.Recurso = eSAPHRecursos.UsaSAPHDB
            Assert.Empty(PesquisarBeneficiarios(New FiltroPesquisaBeneficiario With {.Nome = "maria"}))
        Finally
            BOSAPHInteroperacao.ModoSimulado = False
            BOSAPHInteroperacao.Recurso = eSAPHRecursos.UsaSAPHDB
        End Try
    End Sub

    <Fact>
    Public Sub LinkDaPaginaDoClienteAssinadoPeloDia()
        Banco.Inicializa()
        Dim desfaz = DefineParametro(eParametros.SFClientePesquisaExterna, eTiposValorParametro.Texto, "https://clientes.exemplo/pesquisa")
        Try
            Assert.True(SFPesquisaExterna.UtilizaPesquisaExterna)
            Dim hoje = BOMisc.DataHoraAtual().ToString("ddMMyyyy")
            Dim hash = String.Concat(Security.Cryptography.MD5.Create().ComputeHash(Text.Encoding.UTF8.GetBytes($"123|{hoje}|000000")).Select(Function(b) b.ToString("X2")))
            Assert.Equal($"https://clientes.exemplo/pesquisa?C=123&H={hash}", SFPesquisaExterna.GeraURL("123"))
        Finally
            desfaz()
        End Try
    End Sub

End Class
