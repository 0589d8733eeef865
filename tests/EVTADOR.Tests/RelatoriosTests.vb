''' <summary>
''' The report catalogue, the filters taken from the report screen's trees, and a report's data.
''' </summary>
Public Class RelatoriosTests

    <Fact>
    Public Sub Relatorio101ContaAsLigacoesRecebidasPorClassificacao()
        Banco.Inicializa()
        ' GeraListaRelatorios returns the catalogue as an indexable list. The assertions show that
        ' index 0 is report 101, and the next test uses index 1 for report 102. Putting another
        ' report ahead of them in the catalogue would shift these indexes.
        Dim oRelatorio As Relatorio = RelatorioLigacoes.GeraListaRelatorios()(0)
        Assert.Equal(101, oRelatorio.Tipo)
        Assert.Equal("101 - Ligações recebidas - por classificação", oRelatorio.Nome)
        ' The catalogue entry carries its own chart, grouping-field and weekday settings.
        ' FiltrarDiaSemana is checked here because the Monday filter built below relies on it.
        Assert.False(oRelatorio.Grafico.MostrarLegenda)
        Assert.Equal("Classificação", oRelatorio.CampoAgragador)
        Assert.True(oRelatorio.FiltrarDiaSemana)

        ' Calls of March 2031 in the history database: received (SENTIDO 1) on a Monday or a
        ' Tuesday, one of them of a classification report 101 leaves out, one made (SENTIDO 2).
        Dim nCod As Integer = 360000
        ' Each tuple is (start time, SENTIDO, CLASSIFICACAO). Traced against the filter, the
        ' Tuesday row falls to the weekday filter, the SENTIDO 2 row to the direction and the
        ' April row to the month. The classification-6 row is left out by the report. That leaves
        ' two Monday calls of classification 2 and one of classification 3.
        For Each oLigacao In {("2031-03-03 08:10", 1, 2), ("2031-03-03 09:15", 1, 2), ("2031-03-10 10:00", 1, 6),
                              ("2031-03-04 08:00", 1, 2), ("2031-03-03 11:00", 1, 3), ("2031-03-03 12:00", 2, 2), ("2031-04-07 08:00", 1, 2)}
            ' nCod is incremented before the insert, so the seven rows get keys 360001 to 360007.
            ' Each test in this class draws its keys from its own block.
            nCod += 1
            ' The placeholders follow the column list, not the tuple order: Item3, Item1 and Item2
            ' fill CLASSIFICACAO, HORA_INICIO and SENTIDO. The rows go to the DataWarehouse
            ' database, and the counts below show the report reads them there.
            DBControl.ExecuteSQL(String.Format("INSERT INTO LIGACOES (COD_LIGACAO, CLASSIFICACAO, HORA_INICIO, SENTIDO, TELEFONE) VALUES ({0}, {1}, '{2}', {3}, '8133334444')",
                                               nCod, oLigacao.Item3, oLigacao.Item1, oLigacao.Item2), eDatabases.DataWarehouse)
        Next

        ' What the screen's trees give: the month March 2031 and, of the weekdays, Monday (2).
        Dim oMes As New TreeNode("Março") With {.Tag = "3/2031"}
        ' This month node carries a month/year tag, while the other tests pass day nodes tagged
        ' year/month/day. CheckFiltroPorDatas is given both kinds in this class.
        Dim oDias As New TreeNode("Dias")
        oDias.Nodes.Add(New TreeNode("Domingo") With {.Tag = "1"})
        ' Weekday tags number the days from Sunday as 1. Only the checked node, Monday, ends up in
        ' the filter; the unchecked Sunday and Tuesday nodes are passed in the same tree but are
        ' not selected.
        oDias.Nodes.Add(New TreeNode("Segunda") With {.Tag = "2", .Checked = True})
        oDias.Nodes.Add(New TreeNode("Terça") With {.Tag = "3"})
        ' TipoDadosConsulta Dados asks for the aggregated table, one row per group with its Valor.
        ' The second test uses DadosOrigem to get the raw rows instead.
        Dim oFiltro As New FiltroReports With {.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados,
            .FiltroDatas = MetodosCheckInterfaceReports.CheckFiltroPorDatas(New List(Of TreeNode) From {oMes}),
            .FiltroDiasdaSemana = MetodosCheckInterfaceReports.CheckFiltroPorDiaSemana(oDias)}

        Dim dt As DataTable = BOReports.ExecutaRelatorio(oFiltro, oRelatorio)
        ' The rows come back as Classificação and Valor pairs. Atendida holds the two Monday calls
        ' of classification 2 and Trote the one of classification 3, in that order.
        Assert.Equal({"Atendida", "Trote"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Classificação"))))
        Assert.Equal({2, 1}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Valor"))))
    End Sub

    <Fact>
    Public Sub Relatorio102MediaPorDiaERelatorio101HoraDasLigacoes()
        Banco.Inicializa()
        ' Two days of May 2032 at extension 201: one call at nine on each day, one at ten on the first.
        Dim nCod As Integer = 360100
        ' Traced for report 102: hour 09 has one call on each of the two days, so 2 / 2 = 1. Hour
        ' 10 has one call in all, so 1 / 2 = 0.5. These are the values asserted below.
        For Each sHora In {"2032-05-03 09:10", "2032-05-04 09:20", "2032-05-03 10:00"}
            nCod += 1
            DBControl.ExecuteSQL(String.Format("INSERT INTO LIGACOES (COD_LIGACAO, CLASSIFICACAO, HORA_INICIO, SENTIDO, TELEFONE, RAMAL) VALUES ({0}, 2, '{1}', 1, '8133334444', '201')",
                                               nCod, sHora), eDatabases.DataWarehouse)
        Next
        ' Two day nodes make a date filter covering just those two days. The same filter serves
        ' both report runs below.
        Dim oDias = MetodosCheckInterfaceReports.CheckFiltroPorDatas(New List(Of TreeNode) From {New TreeNode With {.Tag = "2032/05/03"}, New TreeNode With {.Tag = "2032/05/04"}})

        ' Report 102 averages the calls of each hour over the two days.
        Dim dt = BOReports.ExecutaRelatorio(New FiltroReports With {.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados, .FiltroDatas = oDias, .NumeroDias = 2},
                                            RelatorioLigacoes.GeraListaRelatorios()(1))
        ' With NumeroDias = 2 in the filter, each hour's count is divided by two. Código holds the
        ' hour as a two-digit string, with one row per hour that has calls.
        Assert.Equal({"09", "10"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Código"))))
        ' Valor is read as Decimal because the averages can be fractional; CInt would round the
        ' 0.5 to 0.
        Assert.Equal({1D, 0.5D}, dt.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("Valor"))))

        ' Report 101's raw rows give each call's hour and minute.
        dt = BOReports.ExecutaRelatorio(New FiltroReports With {.TipoDadosConsulta = eTipoDadosConsultaSaphReports.DadosOrigem, .FiltroDatas = oDias},
                                        RelatorioLigacoes.GeraListaRelatorios()(0))
        ' The raw rows come ordered by start time across both days, so 09:10 and 10:00 of the
        ' first day come before 09:20 of the second. This is not the insertion order. Hora Início
        ' shows only hour and minute.
        Assert.Equal({"09:10", "10:00", "09:20"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Hora Início"))))
    End Sub

    <Fact>
    Public Sub RelatorioSemOFiltroPedidoERecusado()
        Banco.Inicializa()
        ' Report 101 offers no team filter; report 601 is listed only for a user with the right.
        Dim oFiltro As New FiltroReports With {.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados, .FiltroEquipes = "1"}
        ' ExecutaRelatorio rejects a filter the report doesn't offer. The message arrives wrapped
        ' as the InnerException of the ApplicationException, so checking ex.Message alone would
        ' not find it.
        Dim ex = Assert.Throws(Of ApplicationException)(Function() BOReports.ExecutaRelatorio(oFiltro, RelatorioLigacoes.GeraListaRelatorios()(0)))
        Assert.Equal("Filtro Equipes não disponível para esse relatório.", ex.InnerException.Message)
        ' Without an argument, RelatorioOutros lists only report 600. Passing True adds report
        ' 601.
        Assert.Equal({600}, RelatorioOutros.GeraListaRelatorios().Select(Function(r) r.Tipo))
        Assert.Equal({600, 601}, RelatorioOutros.GeraListaRelatorios(True).Select(Function(r) r.Tipo))
    End Sub

    <Fact>
    Public Sub TituloEscolhidoNaListaVoltaAoSeuRelatorio()
        ' The screen turns the chosen title back into the report with Texto2Valor.
        Dim oTodos As New ListBox, oPrimarios As New ListBox
        ' Both loaders fill their list box with SyleNia.ListItem entries. Each entry's Text is the
        ' title shown, and its Value is the number Texto2Valor must give back for that title.
        BOReports.CarregaLista(oTodos)
        BOReports.CarregaListaAPHsPrimarios(oPrimarios)
        ' Every item of both lists must round-trip through Texto2Valor. Two equal titles with
        ' different values could not both pass.
        For Each oItem In oTodos.Items.Cast(Of SyleNia.ListItem).Concat(oPrimarios.Items.Cast(Of SyleNia.ListItem))
            Assert.Equal(CInt(oItem.Value), CInt(BOReports.Texto2Valor(oItem.Text)))
        Next
    End Sub

    <Fact>
    Public Sub Relatorio510MediaSemOsTemposNaoRegistrados()
        Banco.Inicializa()
        ' One team, two calls of 2035: one activation of 90 s and one with no time recorded.
        DBControl.ExecuteSQL("INSERT INTO TIPOS_EQUIPES (COD_TIPO_EQUIPE, NOME) VALUES (363001, 'Rel510 Tipo')", eDatabases.Producao)
        DBControl.ExecuteSQL("INSERT INTO EQUIPES (COD_EQUIPE, NOME, COD_TIPO_EQUIPE) VALUES (363001, 'Rel510 Equipe', 363001)", eDatabases.Producao)
        DBControl.ExecuteSQL("INSERT INTO LOCAIS (COD_LOCAL, ENDERECO) VALUES (363001, 'Rua Rel510')", eDatabases.Producao)
        ' Each tuple is (key, TEMPO_ACIONAMENTO as SQL text). The string NULL goes in unquoted, so
        ' the second decision has no time at all rather than zero.
        For Each oMissao In {(363001, "90"), (363002, "NULL")}
            ' The three statements share {0}, so the call, patient and decision of one mission use
            ' the same key and refer to each other. Only the DECISOES statement uses {1}.
            For Each sSQL In {"INSERT INTO CHAMADOS (COD_CHAMADO, HORA_INICIO, MOTIVO, COD_ORIGEM) VALUES ({0}, '2035-06-01 09:00', 1, 363001)",
                              "INSERT INTO PACIENTES (COD_PACIENTE, COD_CHAMADO, NOME) VALUES ({0}, {0}, 'Rel510 Paciente')",
                              "INSERT INTO DECISOES (COD_DECISAO, COD_PACIENTE, COD_EQUIPE, TIPO_DECISAO, DECISAO, TEMPO_ACIONAMENTO) VALUES ({0}, {0}, 363001, 1, 1, {1})"}
                DBControl.ExecuteSQL(String.Format(sSQL, oMissao.Item1, oMissao.Item2), eDatabases.Producao)
            Next
        Next
        Dim oDias = MetodosCheckInterfaceReports.CheckFiltroPorDatas(New List(Of TreeNode) From {New TreeNode With {.Tag = "2035/06/01"}})
        ' UseDB Producao points the report at the production database, where these rows were
        ' written. Report 510 is picked by its Tipo rather than by index.
        Dim dt = BOReports.ExecutaRelatorio(New FiltroReports With {.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados, .FiltroDatas = oDias, .UseDB = eDatabases.Producao},
                                            RelatorioAPHPrimario.GeraListaRelatorios().Single(Function(r) r.Tipo = 510))
        ' A single row of 90 shows the missing time is left out of the average. Counted as zero,
        ' it would give (90 + 0) / 2 = 45.
        Assert.Equal({90}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Valor"))))
    End Sub

    <Fact>
    Public Sub Relatorio510ComMargemDeConfianca()
        Banco.Inicializa()
        ' The margin the screen offers for report 510; the report still runs and gives its table.
        Dim oFiltro As New FiltroReports With {.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados, .UseDB = eDatabases.Producao,
            .MargemDeConfianca = New MargemDeConfianca With {.IdadeMinima = 60, .IdadeMaxima = 300}}
        ' No date filter is set, so the report runs over whatever missions the database holds.
        ' Only the column layout is checked, and it stays the same with the margin set.
        Dim dt = BOReports.ExecutaRelatorio(oFiltro, RelatorioAPHPrimario.GeraListaRelatorios().Single(Function(r) r.Tipo = 510))
        Assert.Equal({"Código", "Descrição", "Valor", "Missões"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
    End Sub

    <Fact>
    Public Sub Relatorio217ContaPorAfeccaoMaeEFaixaEtaria()
        Banco.Inicializa()
        ' A decision of 2033 whose ICD-10 code is a child of another; report 217 counts it under the parent.
        For Each sSQL In {"INSERT INTO CID10 (COD_CID10, COD_PAI, CODIGO, DESCRICAO, SELECIONAR_REG_LOCAL, SELECIONAR_REG_TELEFONE, SELECIONAR_TRANSPORTE, VISUALIZAR_REG_LOCAL, VISUALIZAR_REG_TELEFONE, VISUALIZAR_TRANSPORTE) VALUES (361001, NULL, 'R217', 'Rel217 Mae', 1, 1, 1, 1, 1, 1)",
                          "INSERT INTO CID10 (COD_CID10, COD_PAI, CODIGO, DESCRICAO, SELECIONAR_REG_LOCAL, SELECIONAR_REG_TELEFONE, SELECIONAR_TRANSPORTE, VISUALIZAR_REG_LOCAL, VISUALIZAR_REG_TELEFONE, VISUALIZAR_TRANSPORTE) VALUES (361002, 361001, 'R217.1', 'Rel217 Filha', 1, 1, 1, 1, 1, 1)",
                          "INSERT INTO LOCAIS (COD_LOCAL, ENDERECO) VALUES (361001, 'Rua Rel217')",
                          "INSERT INTO CHAMADOS (COD_CHAMADO, HORA_INICIO, MOTIVO, COD_ORIGEM) VALUES (361001, '2033-06-01 10:00', 1, 361001)",
                          "INSERT INTO PACIENTES (COD_PACIENTE, COD_CHAMADO, NOME, IDADE) VALUES (361001, 361001, 'Rel217 Paciente', 30)",
                          "INSERT INTO EQUIPES (COD_EQUIPE, NOME) VALUES (361001, 'Rel217 Equipe')",
                          "INSERT INTO DECISOES (COD_DECISAO, COD_PACIENTE, COD_EQUIPE, TIPO_DECISAO, DECISAO, COD_CID10) VALUES (361001, 361001, 361001, 2, 1, 361002)"}
            ' The rows are inserted so each one's references already exist. The parent ICD-10
            ' entry goes before its child, the place before the call, the call before the patient,
            ' and the team before the decision.
            DBControl.ExecuteSQL(sSQL, eDatabases.Producao)
        Next
        Dim oDias = MetodosCheckInterfaceReports.CheckFiltroPorDatas(New List(Of TreeNode) From {New TreeNode With {.Tag = "2033/06/01"}})
        Dim dt = BOReports.ExecutaRelatorio(New FiltroReports With {.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados, .FiltroDatas = oDias, .UseDB = eDatabases.Producao},
                                            RelatorioAPHPrimario.GeraListaRelatorios().Single(Function(r) r.Tipo = 217))
        ' Código is the parent's key 361001, not the child's 361002 recorded on the decision.
        ' Valor counts the one decision under that parent.
        Assert.Equal({361001}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Código"))))
        Assert.Equal({1}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Valor"))))
    End Sub

    <Fact>
    Public Sub Relatorio513MediaPorEquipeEFaixaDeTempo()
        Banco.Inicializa()
        ' One team, two calls of 2034 in the same band (response 200 s): arrival 100 and 51 seconds after the decision.
        DBControl.ExecuteSQL("INSERT INTO TIPOS_EQUIPES (COD_TIPO_EQUIPE, NOME) VALUES (362001, 'Rel513 Tipo')", eDatabases.Producao)
        DBControl.ExecuteSQL("INSERT INTO EQUIPES (COD_EQUIPE, NOME, COD_TIPO_EQUIPE) VALUES (362001, 'Rel513 Equipe', 362001)", eDatabases.Producao)
        DBControl.ExecuteSQL("INSERT INTO LOCAIS (COD_LOCAL, ENDERECO) VALUES (362001, 'Rua Rel513')", eDatabases.Producao)
        ' Each tuple is (key, arrival time). The decisions fall on the hour, so the arrivals come
        ' 100 s and 51 s after them. TEMPO_RESPOSTA 200 on both puts them in the same band.
        For Each oMissao In {(362001, "2034-06-01 10:01:40"), (362002, "2034-06-01 11:00:51")}
            Dim nCod = oMissao.Item1
            For Each sSQL In {"INSERT INTO CHAMADOS (COD_CHAMADO, HORA_INICIO, MOTIVO, COD_ORIGEM) VALUES ({0}, '2034-06-01 09:00', 1, 362001)",
                              "INSERT INTO PACIENTES (COD_PACIENTE, COD_CHAMADO, NOME) VALUES ({0}, {0}, 'Rel513 Paciente')",
                              "INSERT INTO DECISOES (COD_DECISAO, COD_PACIENTE, COD_EQUIPE, TIPO_DECISAO, DECISAO, DATAHORA, TEMPO_RESPOSTA) VALUES ({0}, {0}, 362001, 1, 1, '{1}', 200)",
                              "INSERT INTO EVENTOS (COD_EVENTO, COD_DECISAO, COD_EQUIPE, EVENTO, DATAHORA) VALUES ({0}, {0}, 362001, 7, '{2}')"}
                ' String.Format gets all three arguments for every statement, and each statement
                ' uses only the placeholders it names. {1}, the decision time chosen by key, feeds
                ' DECISOES; {2}, the arrival time, feeds the type-7 EVENTOS row.
                DBControl.ExecuteSQL(String.Format(sSQL, nCod, If(nCod = 362001, "2034-06-01 10:00:00", "2034-06-01 11:00:00"), oMissao.Item2), eDatabases.Producao)
            Next
        Next
        Dim oDias = MetodosCheckInterfaceReports.CheckFiltroPorDatas(New List(Of TreeNode) From {New TreeNode With {.Tag = "2034/06/01"}})
        Dim dt = BOReports.ExecutaRelatorio(New FiltroReports With {.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados, .FiltroDatas = oDias, .UseDB = eDatabases.Producao},
                                            RelatorioAPHPrimario.GeraListaRelatorios().Single(Function(r) r.Tipo = 513))
        ' (100 + 51) / 2 rounds to 76.
        Assert.Equal({76}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Valor"))))
        ' Missões counts both missions that entered the average.
        Assert.Equal({2}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Missões"))))
    End Sub

    <Fact>
    Public Sub Relatorio514MediaSemAsMissoesSemChegada()
        Banco.Inicializa()
        ' One team, two calls of 2036: arrival (event 7) 600 s after the decision, and one with no arrival recorded.
        DBControl.ExecuteSQL("INSERT INTO TIPOS_EQUIPES (COD_TIPO_EQUIPE, NOME) VALUES (364001, 'Rel514 Tipo')", eDatabases.Producao)
        DBControl.ExecuteSQL("INSERT INTO EQUIPES (COD_EQUIPE, NOME, COD_TIPO_EQUIPE) VALUES (364001, 'Rel514 Equipe', 364001)", eDatabases.Producao)
        DBControl.ExecuteSQL("INSERT INTO LOCAIS (COD_LOCAL, ENDERECO) VALUES (364001, 'Rua Rel514')", eDatabases.Producao)
        ' Both missions get a decision at the same time. Only the first gets an arrival event,
        ' which is inserted after the loop.
        For Each nCod In {364001, 364002}
            For Each sSQL In {"INSERT INTO CHAMADOS (COD_CHAMADO, HORA_INICIO, MOTIVO, COD_ORIGEM) VALUES ({0}, '2036-06-01 09:00', 1, 364001)",
                              "INSERT INTO PACIENTES (COD_PACIENTE, COD_CHAMADO, NOME) VALUES ({0}, {0}, 'Rel514 Paciente')",
                              "INSERT INTO DECISOES (COD_DECISAO, COD_PACIENTE, COD_EQUIPE, TIPO_DECISAO, DECISAO, DATAHORA) VALUES ({0}, {0}, 364001, 1, 1, '2036-06-01 10:00:00')"}
                DBControl.ExecuteSQL(String.Format(sSQL, nCod), eDatabases.Producao)
            Next
        Next
        ' Event 7, ten minutes after the decision, gives the 600 s. The second decision has no
        ' such event.
        DBControl.ExecuteSQL("INSERT INTO EVENTOS (COD_EVENTO, COD_DECISAO, COD_EQUIPE, EVENTO, DATAHORA) VALUES (364001, 364001, 364001, 7, '2036-06-01 10:10:00')", eDatabases.Producao)
        Dim oDias = MetodosCheckInterfaceReports.CheckFiltroPorDatas(New List(Of TreeNode) From {New TreeNode With {.Tag = "2036/06/01"}})
        Dim dt = BOReports.ExecutaRelatorio(New FiltroReports With {.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados, .FiltroDatas = oDias, .UseDB = eDatabases.Producao},
                                            RelatorioAPHPrimario.GeraListaRelatorios().Single(Function(r) r.Tipo = 514))
        ' The result is 600 rather than (600 + 0) / 2 = 300, so the mission without an arrival is
        ' left out of the average instead of counted as zero.
        Assert.Equal({600}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Valor"))))
    End Sub

End Class
