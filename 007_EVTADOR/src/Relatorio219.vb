' Defines the destination-decision pie report with totals at depth 0. Apart from the title its
' settings are identical to 218 and 220, so a change to the shared settings must be repeated in
' each class.
Imports EVTADOR.Relatorio

Public Class Relatorio219
    Inherits RelatorioAPHPrimario

    Public Sub New(ByVal nome As String, cod As Integer)
        MyBase.New(nome, cod)
        ' Nome and DisplayName hold the same text, so keep them in step when renaming.
        Me.Nome = "219 - APH's Socorro por decisão de destino"
        Me.DisplayName = "219 - APH's Socorro por decisão de destino"
        Me.Profundidade = 0
        Me.Grafico.Tipo = DataVisualization.Charting.SeriesChartType.Pie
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
