''' <summary>
''' Configures a pie-chart report of totals at depth 1 by setting inherited report properties in the
''' constructor. Nothing else runs here, so any behaviour beyond these settings comes from
''' RelatorioAPHPrimario.
''' </summary>
Public Class Relatorio215
    Inherits RelatorioAPHPrimario

    Public Sub New(ByVal nome As String, cod As Integer)
        MyBase.New(nome, cod)
        Me.Nome = "215 - APH's Socorro por Tipo e afecção"
        Me.DisplayName = "215 - APH's Socorro por Tipo e afecção"
        Me.Profundidade = 1
        Me.Grafico.Tipo = DataVisualization.Charting.SeriesChartType.Pie
        ' Each slice label shows the X name, the Y count with no decimals and its share of the
        ' pie, so the hidden legend would add nothing.
        Me.Grafico.FormatacaoLabel = "#VALX - #VALY{N00} (#PERCENT)"
        Me.Grafico.MostrarLegenda = False
        Me.Grafico.ValorIntervaloX = 1
        Me.TipoAgregacao = Agregacoes.TOTAL
        Me.MostraGrafico = True
        Me.MeusFiltros.AddRange(New Filtros() {Filtros.Turno, Filtros.Hospital, Filtros.DiasdaSemana, Filtros.Servicos, Filtros.Horas, Filtros.Equipes})
        Me.TipoDecisao = eTipoDecisaoSaphReports.Segunda
        Me.NomeAliasTabelaLigacaoouChamado = "CH"
        MinhasTabPage.AddRange(New eTabPage() {eTabPage.Analise, eTabPage.Dados, eTabPage.DadosOrigem})
    End Sub
End Class
