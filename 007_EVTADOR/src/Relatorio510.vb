''' <summary>
''' Builds a bar-chart report of mean activation time on RelatorioAPHPrimario, at depth 1 with MEDIA
''' aggregation and Y values flagged as minutes. Reports 511 to 516 repeat these settings under
''' other titles.
''' </summary>
Public Class Relatorio510
    Inherits RelatorioAPHPrimario

    Public Sub New(ByVal nome As String, cod As Integer)
        MyBase.New(nome, cod)
        Me.Nome = "510 - Tempo médio acionamento"
        Me.DisplayName = "510 - Tempo médio acionamento"
        Me.Profundidade = 1
        Me.Grafico.Tipo = DataVisualization.Charting.SeriesChartType.Bar
        Me.Grafico.ValorIntervaloX = 1.0
        ' The custom format inserts a literal colon between digit pairs, so a Y value of 1230 is
        ' labelled 12:30 and a value of 45 is labelled :45.
        Me.Grafico.FormatacaoLabel = "#VALY{##:##}"
        Me.Grafico.NomeEixoY = "Tempo médio (minutos)"
        Me.Grafico.MostrarLegenda = False
        Me.Grafico.RelatorioEmMinutos = True
        'Colocar aqui minhas colunas e ordem
        Me.MeusFiltros.AddRange(New Filtros() {Filtros.FaixaDeTempo, Filtros.MargemDeConfianca, Filtros.Turno, Filtros.Hospital, Filtros.DiasdaSemana, Filtros.Servicos, Filtros.Horas, Filtros.Equipes, Filtros.TipoEquipe})
        Me.TipoAgregacao = Relatorio.Agregacoes.MEDIA
        Me.MostraGrafico = True 'Colocando o gráfico estático mesmo;
        Me.TipoDecisao = eTipoDecisaoSaphReports.Segunda
        Me.NomeAliasTabelaLigacaoouChamado = "CH"
        MinhasTabPage.AddRange(New eTabPage() {eTabPage.Analise, eTabPage.Dados, eTabPage.DadosOrigem})
    End Sub

End Class
