Imports EVTADOR.Relatorio

''' <summary>
''' Configures report 222 in its constructor alone: after the base constructor runs, it replaces the
''' names and sets a totalled pie chart, the filters, the Segunda decision type, the CH table alias
''' and three tabs.
''' </summary>
Public Class Relatorio222
    Inherits RelatorioAPHPrimario

    Public Sub New(ByVal nome As String, cod As Integer)
        MyBase.New(nome, cod)
        Me.Nome = "222 - APH's Socorro por origem"
        Me.DisplayName = "222 - APH's Socorro por origem"
        ' Profundidade 0, as in reports 218 to 220.
        Me.Profundidade = 0
        Me.Grafico.Tipo = DataVisualization.Charting.SeriesChartType.Pie
        ' Each slice label reads category, count with no decimals, then its percentage share, so
        ' the legend is turned off.
        Me.Grafico.FormatacaoLabel = "#VALX - #VALY{N00} (#PERCENT)"
        Me.Grafico.MostrarLegenda = False
        Me.Grafico.ValorIntervaloX = 1
        Me.TipoAgregacao = Agregacoes.TOTAL
        Me.MostraGrafico = True
        ' Same filter set as the other Socorro count reports, with no FaixaDeTempo or
        ' MargemDeConfianca.
        Me.MeusFiltros.AddRange(New Filtros() {Filtros.Turno, Filtros.Hospital, Filtros.DiasdaSemana, Filtros.Servicos, Filtros.Horas, Filtros.Equipes})
        Me.TipoDecisao = eTipoDecisaoSaphReports.Segunda
        Me.NomeAliasTabelaLigacaoouChamado = "CH"
        MinhasTabPage.AddRange(New eTabPage() {eTabPage.Analise, eTabPage.Dados, eTabPage.DadosOrigem})
    End Sub
End Class
