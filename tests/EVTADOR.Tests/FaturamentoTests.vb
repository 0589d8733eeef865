''' <summary>
''' Billing. Closed calls (SITUACAO 5) to invoice, invoices with their items, and the bank-slip
''' data of a call.
''' </summary>
Public Class FaturamentoTests

    ' The calls and patients come from the dispatch screens; here they are written as rows.
    Private Shared Sub NovoChamado(nCod As Integer, nSituacao As Integer, sInicio As String, eBanco As eDatabases)
        ' The NOT EXISTS guard lets NovoChamado run more than once against the same database
        ' without duplicating client type 3701.
        DBControl.ExecuteSQL(String.Format("INSERT INTO TIPOS_CLIENTES (COD_TIPO_CL, NOME) SELECT 3701, 'Faturamento Particular' WHERE NOT EXISTS (SELECT 1 FROM TIPOS_CLIENTES WHERE COD_TIPO_CL = 3701)"), eBanco)
        ' Start and end time are the same instant, and every call is worth 150.5.
        DBControl.ExecuteSQL(String.Format("INSERT INTO CHAMADOS (COD_CHAMADO, HORA_INICIO, HORA_FIM, MOTIVO, SITUACAO, VALOR) VALUES ({0}, '{1}', '{1}', 0, {2}, 150.5)", nCod, sInicio, nSituacao), eBanco)
        ' The patient's code equals the call's code, and COD_CLIENTE is "Faturamento-" followed by
        ' that code, which the assertions below rely on.
        DBControl.ExecuteSQL(String.Format("INSERT INTO PACIENTES (COD_PACIENTE, COD_CHAMADO, NOME, COD_CLIENTE, NOME_CLIENTE, TIPO_CLIENTE) VALUES ({0}, {0}, 'Faturamento Paciente {0}', 'Faturamento-{0}', 'Faturamento Cliente', 3701)", nCod), eBanco)
    End Sub

    <Fact>
    Public Sub ChamadoEncerradoEFaturadoEGeraBoleto()
        Banco.Inicializa()
        NovoChamado(370001, 5, "2031-01-10 10:00", eDatabases.Producao)
        ' A call with situation 3 in the same month and client type shows that only situation 5 is
        ' offered for invoicing.
        NovoChamado(370002, 3, "2031-01-11 10:00", eDatabases.Producao)
        Dim oFiltro As New FiltroFatura With {.DataChamadoI = #1/1/2031#, .DataChamadoF = #1/31/2031#, .TipoCliente = 3701}

        ' Only the closed call is to be invoiced.
        Dim dt = BOFatura.CarregaChamadoFaturarDT(oFiltro)
        ' Single asserts that the January filter for type 3701 leaves only the closed call.
        Assert.Equal(370001, CInt(dt.Rows.Cast(Of DataRow).Single()("COD_CHAMADO")))
        Assert.Equal("Faturamento Paciente 370001", dt.Rows(0)("PACIENTE"))
        Assert.Equal("Faturamento Particular", dt.Rows(0)("TIPO_CLIENTE"))
        Dim oAFaturar = BOChamadosAFaturar.CarregaChamadoFaturar(New FiltroFatura With {.TipoCliente = 3701, .Faturado = False}, New BOConfigConsulta).Single()
        ' The amount and client code come from the rows NovoChamado wrote.
        Assert.Equal(150.5D, oAFaturar.Valor.Value)
        Assert.Equal("Faturamento-370001", oAFaturar.CodCliente)

        Dim oFatura As New BOFatura With {.Nf = "Faturamento-NF1", .Data = #1/31/2031#, .CodUsuario = 37, .CodCliente = "Faturamento-370001",
            .BaseIss = 150.5F, .Iss = 5.0F, .ValorIss = 7.53F, .ValorTotal = 150.5F}
        oFatura.Salva()
        ' The item links call 370001 to the invoice, and that link alone moves the call out of the
        ' list to invoice.
        Call New BOItemFatura With {.CodFatura = oFatura.CodFatura, .CodChamado = 370001, .Datahora = #1/31/2031#, .Valor = 150.5F}.Salva()

        ' Once on an invoice, the call is no longer to be invoiced, and is listed with its invoice.
        Assert.Equal(0, BOFatura.CarregaChamadoFaturarDT(oFiltro).Rows.Count)
        ' With Faturado True, the call is listed with its invoice number as NotaFiscal.
        Assert.Equal("Faturamento-NF1", BOChamadosAFaturar.CarregaChamadoFaturar(New FiltroFatura With {.CodChamado = 370001, .Faturado = True}, New BOConfigConsulta).Single().NotaFiscal)
        Dim oLida As New BOFatura
        Assert.True(oLida.Carrega(oFatura.CodFatura.Value))
        Assert.Equal(150.5F, oLida.ValorTotal.Value)

        ' The bank slip: who pays, then the request number the bank gave.
        Call New BOFaturamento With {.CodChamado = 370001, .CodTipoOrcamento = 1, .CodFormaPagamento = 1, .ValorAto = 50D, .CodUsuario = 37,
            .NomeRespPgto = "Faturamento Responsável", .CPFResp = "11122233344"}.Salva(New BOOpcoes)
        ' AtualizaNrSolicitacao writes the text for each listed call in production, and the
        ' BoletoGerado filter then finds the call.
        BOFaturamento.AtualizaNrSolicitacao(New List(Of Integer) From {370001}, "Boleto Gerado", eDatabases.Producao)
        Dim oBoleto = BOChamadosGeracaoBoletos.Consulta(New FiltroChamadosGeracaoBoletos With {.CodChamado = 370001, .BoletoGerado = True}).Single()
        Assert.Equal("Faturamento Responsável", oBoleto.Faturamento_NomeResPgto)
        ' The payer's name and the 50 paid up front come from the BOFaturamento saved above, and
        ' the patient's name from the patient row.
        Assert.Equal(50D, oBoleto.Faturamento_ValorPagoAto.Value)
        Assert.Equal("Faturamento Paciente 370001", oBoleto.Paciente_NomePaciente)
        ' The amount paid is noted on the call.
        Assert.Contains("para 50", CStr(DBControl.CarregaDT("SELECT OBS FROM OBSERVACOES WHERE COD_CHAMADO = 370001", Nothing).Rows(0)("OBS")))
    End Sub

    <Fact>
    Public Sub ChamadoDoHistoricoTrazAFaturaDaProducao()
        Banco.Inicializa()
        NovoChamado(370003, 5, "2031-02-10 10:00", eDatabases.DataWarehouse)
        ' The call is written to both databases, while the invoice and its item are saved only in
        ' production.
        NovoChamado(370003, 5, "2031-02-10 10:00", eDatabases.Producao)
        Dim oFatura As New BOFatura With {.Nf = "Faturamento-NF3", .Data = #2/28/2031#, .CodUsuario = 37, .BaseIss = 1.0F, .Iss = 1.0F, .ValorIss = 1.0F, .ValorTotal = 1.0F}
        oFatura.Salva()
        Call New BOItemFatura With {.CodFatura = oFatura.CodFatura, .CodChamado = 370003, .Datahora = #2/28/2031#, .Valor = 1.0F}.Salva()

        ' The history tables are read directly, and over the linked server when the DW is on another server.
        Dim oLinkServer = GetType(DBControl).GetField("_UtilizarLinkServer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        ' The private field's value is kept and put back in the Finally, so other tests see the
        ' setting as it was.
        Dim bLinkServer = oLinkServer.GetValue(Nothing)
        Try
            For Each bUsa In {False, True}
                oLinkServer.SetValue(Nothing, CType(bUsa, Boolean?))
                ' Each pass reads from the DataWarehouse, once directly and once through the
                ' linked server, and both must join in the production invoice.
                Dim oChamado = BOChamadosAFaturar.CarregaChamadoFaturar(New FiltroFatura With {.CodChamado = 370003},
                                                                       New BOConfigConsulta With {.UseDB = eDatabases.DataWarehouse}).Single()
                Assert.Equal("Faturamento-NF3", oChamado.NotaFiscal)
                Assert.Equal("Faturamento Paciente 370003", oChamado.Paciente)
            Next
        Finally
            oLinkServer.SetValue(Nothing, bLinkServer)
        End Try
    End Sub

    <Fact>
    Public Sub ChamadosDoHistoricoFiltradosPorFaturado()
        Banco.Inicializa()
        ' Both calls and their patients exist only in the DataWarehouse.
        For Each nCod In {370004, 370005}
            ' Migrated: the call and its patient are only in the history, the invoice in production.
            NovoChamado(nCod, 5, "2031-04-10 10:00", eDatabases.DataWarehouse)
        Next
        Dim oFatura As New BOFatura With {.Nf = "Faturamento-NF5", .Data = #4/30/2031#, .CodUsuario = 37, .BaseIss = 1.0F, .Iss = 1.0F, .ValorIss = 1.0F, .ValorTotal = 1.0F}
        oFatura.Salva()
        ' Only 370004 gets an invoice item, so it is the one invoiced call of April.
        Call New BOItemFatura With {.CodFatura = oFatura.CodFatura, .CodChamado = 370004, .Datahora = #4/30/2031#, .Valor = 1.0F}.Salva()

        ' Read from the history, the invoiced call is listed only as invoiced and the other only as not invoiced.
        Dim oConfig As New BOConfigConsulta With {.UseDB = eDatabases.DataWarehouse}
        ' The April filter with Faturado True must return exactly the invoiced call, with its
        ' invoice number.
        Dim oFaturado = BOChamadosAFaturar.CarregaChamadoFaturar(New FiltroFatura With {.DataChamadoI = #4/1/2031#, .DataChamadoF = #4/30/2031#, .Faturado = True}, oConfig).Single()
        Assert.Equal(370004, oFaturado.CodChamado.Value)
        Assert.Equal("Faturamento-NF5", oFaturado.NotaFiscal)
        ' The same filter with Faturado False returns only the other call.
        Dim oNaoFaturado = BOChamadosAFaturar.CarregaChamadoFaturar(New FiltroFatura With {.DataChamadoI = #4/1/2031#, .DataChamadoF = #4/30/2031#, .Faturado = False}, oConfig).Single()
        Assert.Equal(370005, oNaoFaturado.CodChamado.Value)
    End Sub

    <Fact>
    Public Sub ChamadoComEquipesDiferentesNasDecisoesApareceUmaVez()
        Banco.Inicializa()
        NovoChamado(370006, 5, "2031-05-10 10:00", eDatabases.Producao)
        ' With no client type, the call stays out of the other tests' lists.
        For Each sSql In {"UPDATE PACIENTES SET TIPO_CLIENTE = NULL WHERE COD_PACIENTE = 370006",
                          "INSERT INTO TIPOS_EQUIPES (COD_TIPO_EQUIPE, NOME) VALUES (370001, 'Faturamento Básica'), (370002, 'Faturamento Avançada')",
                          "INSERT INTO EQUIPES (COD_EQUIPE, NOME, COD_TIPO_EQUIPE) VALUES (370001, 'Faturamento Equipe 1', 370001), (370002, 'Faturamento Equipe 2', 370002)",
                          "INSERT INTO DECISOES (COD_PACIENTE, COD_EQUIPE, TIPO_DECISAO, DECISAO) VALUES (370006, 370001, 1, 1)",
                          "INSERT INTO DECISOES (COD_PACIENTE, COD_EQUIPE, TIPO_DECISAO, DECISAO) VALUES (370006, 370002, 2, 1)"}
            ' Each statement runs in production: the patient loses its client type, two team types
            ' and two teams are created, and one decision of type 1 and one of type 2 link the
            ' patient to those teams.
            DBControl.ExecuteSQL(sSql, eDatabases.Producao)
        Next

        ' The type 2 decision's team gives the team type.
        Dim oChamado = BOChamadosAFaturar.CarregaChamadoFaturar(New FiltroFatura With {.CodChamado = 370006}, New BOConfigConsulta).Single()
        ' Single shows that the two decisions still give one row, and the team type is taken from
        ' the team of the type 2 decision.
        Assert.Equal("Faturamento Avançada", oChamado.TipoEquipe)
    End Sub

    <Fact>
    Public Sub FaturasFiltradasPorFaturado()
        Banco.Inicializa()
        Dim oFatura As New BOFatura With {.Nf = "Faturamento-NF4", .Data = #3/31/2031#, .CodUsuario = 37, .BaseIss = 1.0F, .Iss = 1.0F, .ValorIss = 1.0F, .ValorTotal = 1.0F}
        oFatura.Salva()
        ' The invoice has no items, yet it is listed when Faturado is True.
        Dim dt = BOFatura.CarregaDT(New FiltroFatura With {.Faturado = True})
        Assert.Contains(oFatura.CodFatura.Value, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("COD_FATURA"))))
    End Sub

End Class
