' Defines the transport-by-reason pie report as a RelatorioAPHSecundario with totals at depth 0
' and six filters. Apart from the name, its settings are identical to 412.
Imports EVTADOR.Relatorio

Public Class Relatorio413
    Inherits RelatorioAPHSecundario

    Public Sub New(ByVal nome As String, cod As Integer)
        MyBase.New(nome, cod)
        Me.Nome = "413 - APH's Transporte por Motivo"
        Me.DisplayName = "413 - APH's Transporte por Motivo"
        ' Depth 0 matches 411 and 412, and 416 is the only transport report here set to 1.
        Me.Profundidade = 0
        Me.Grafico.Tipo = DataVisualization.Charting.SeriesChartType.Pie
        Me.Grafico.FormatacaoLabel = "#VALX - #VALY{N00} (#PERCENT)"
        Me.Grafico.MostrarLegenda = False
        Me.Grafico.ValorIntervaloX = 1
        Me.TipoAgregacao = Agregacoes.TOTAL
        Me.MeusFiltros.AddRange(New Filtros() {Filtros.Turno, Filtros.Hospital, Filtros.DiasdaSemana, Filtros.Servicos, Filtros.Horas, Filtros.Equipes})
        Me.TipoDecisao = eTipoDecisaoSaphReports.Transporte
        Me.NomeAliasTabelaLigacaoouChamado = "CH"
        MinhasTabPage.AddRange(New eTabPage() {eTabPage.Analise, eTabPage.Dados, eTabPage.DadosOrigem})
    End Sub
End Class
