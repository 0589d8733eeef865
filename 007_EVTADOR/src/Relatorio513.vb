' Configures the arrival-by-band bar report with the same property values as 512: the
' RelatorioAPHPrimario base, MEDIA averages, depth 1, minute Y values and nine filters.
Imports EVTADOR.Relatorio

Public Class Relatorio513
    Inherits RelatorioAPHPrimario

    Public Sub New(ByVal nome As String, cod As Integer)
        MyBase.New(nome, cod)
        Me.Nome = "513 - Chegada no local por faixa"
        Me.DisplayName = "513 - Chegada no local por faixa"
        Me.Profundidade = 1
        Me.Grafico.Tipo = DataVisualization.Charting.SeriesChartType.Bar
        Me.Grafico.ValorIntervaloX = 1.0
        Me.Grafico.FormatacaoLabel = "#VALY{##:##}"
        ' All six time reports, 510 to 516, share this axis caption.
        Me.Grafico.NomeEixoY = "Tempo médio (minutos)"
        'Colocar aqui minhas colunas e ordem
        Me.MeusFiltros.AddRange(New Filtros() {Filtros.FaixaDeTempo, Filtros.MargemDeConfianca, Filtros.Turno, Filtros.Hospital, Filtros.DiasdaSemana, Filtros.Servicos, Filtros.Horas, Filtros.Equipes, Filtros.TipoEquipe})
        Me.Grafico.MostrarLegenda = False
        Me.Grafico.RelatorioEmMinutos = True
        ' With MEDIA, each bar is the average of its group rather than the sum used by the TOTAL
        ' pie reports.
        Me.TipoAgregacao = Relatorio.Agregacoes.MEDIA
        Me.MostraGrafico = True 'Colocando o gráfico estático mesmo;
        Me.TipoDecisao = eTipoDecisaoSaphReports.Segunda
        Me.NomeAliasTabelaLigacaoouChamado = "CH"
        MinhasTabPage.AddRange(New eTabPage() {eTabPage.Analise, eTabPage.Dados, eTabPage.DadosOrigem})
    End Sub
End Class
