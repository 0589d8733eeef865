''' <summary>
''' Configures report 515 as a bar chart where reports 417 and 418 use pies, with MEDIA aggregation
''' in place of TOTAL, RelatorioEmMinutos set and a Y axis named for minutes. Labels use the custom
''' numeric format ##:##, so a value of 1234 shows as 12:34. Nine filters are offered, adding
''' FaixaDeTempo, MargemDeConfianca and TipoEquipe to those of 417.
''' </summary>
Public Class Relatorio515
    Inherits RelatorioAPHSecundario

    Sub New(ByVal nome As String, ByVal cod As Integer)
        MyBase.New(nome, cod)
        Me.Nome = "515 - Tempo Médio Total da Missão Tipo Transporte"
        Me.DisplayName = "515 - Tempo Médio Total da Missão Tipo Transporte"
        Me.Profundidade = 1
        Me.Grafico.Tipo = DataVisualization.Charting.SeriesChartType.Bar
        With Me.Grafico
            .ValorIntervaloX = 1
            .FormatacaoLabel = "#VALY{##:##}"
            .NomeEixoY = "Tempo médio (minutos)"
            .MostrarLegenda = False
            .RelatorioEmMinutos = True
        End With
        Me.TipoAgregacao = Agregacoes.MEDIA

        MeusFiltros.AddRange(New Filtros() {Filtros.FaixaDeTempo, Filtros.MargemDeConfianca, Filtros.Turno, Filtros.Hospital, Filtros.DiasdaSemana, Filtros.Servicos, Filtros.Horas, Filtros.Equipes, Filtros.TipoEquipe})
        TipoDecisao = eTipoDecisaoSaphReports.Transporte

        Me.NomeAliasTabelaLigacaoouChamado = "CH"
        Me.MinhasTabPage.AddRange(New eTabPage() {eTabPage.Analise, eTabPage.Dados, eTabPage.DadosOrigem})

    End Sub

End Class
