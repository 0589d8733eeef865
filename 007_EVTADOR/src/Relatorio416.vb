' Configures the pie report of transport missions sent, on RelatorioAPHSecundario with totals and
' the Transporte decision. It departs from 411 to 413 by using depth 1 and an extra TipoEquipe
' filter.
Imports EVTADOR.Relatorio

Public Class Relatorio416
    Inherits RelatorioAPHSecundario

    Public Sub New(ByVal nome As String, cod As Integer)
        MyBase.New(nome, cod)
        Me.Nome = "416 - Missões Transporte Enviadas"
        Me.DisplayName = "416 - Missões Transporte Enviadas"

        Me.Profundidade = 1
        Me.Grafico.Tipo = DataVisualization.Charting.SeriesChartType.Pie
        Me.Grafico.FormatacaoLabel = "#VALX - #VALY{N00} (#PERCENT)"
        Me.Grafico.MostrarLegenda = False
        Me.Grafico.ValorIntervaloX = 1
        Me.TipoAgregacao = Agregacoes.TOTAL
        ' TipoEquipe is appended last, so it follows Equipes in the filter list, and the other
        ' transport reports do not have it.
        Me.MeusFiltros.AddRange(New Filtros() {Filtros.Turno, Filtros.Hospital, Filtros.DiasdaSemana, Filtros.Servicos, Filtros.Horas, Filtros.Equipes, Filtros.TipoEquipe})
        Me.TipoDecisao = eTipoDecisaoSaphReports.Transporte
        Me.NomeAliasTabelaLigacaoouChamado = "CH"
        MinhasTabPage.AddRange(New eTabPage() {eTabPage.Analise, eTabPage.Dados, eTabPage.DadosOrigem})
    End Sub

End Class
