' Sets up the transport-by-type pie report on RelatorioAPHSecundario with depth 0, TOTAL
' aggregation and the Transporte decision. Its configuration matches 411 and 413 except for the
' title.
Imports EVTADOR.Relatorio

Public Class Relatorio412
    Inherits RelatorioAPHSecundario

    Public Sub New(ByVal nome As String, cod As Integer)
        MyBase.New(nome, cod)
        Me.Nome = "412 - APH's transporte por tipo"
        Me.DisplayName = "412 - APH's transporte por tipo"
        Me.Profundidade = 0
        Me.Grafico.Tipo = DataVisualization.Charting.SeriesChartType.Pie
        Me.Grafico.FormatacaoLabel = "#VALX - #VALY{N00} (#PERCENT)"
        Me.Grafico.MostrarLegenda = False
        Me.Grafico.ValorIntervaloX = 1
        Me.TipoAgregacao = Agregacoes.TOTAL
        Me.MeusFiltros.AddRange(New Filtros() {Filtros.Turno, Filtros.Hospital, Filtros.DiasdaSemana, Filtros.Servicos, Filtros.Horas, Filtros.Equipes})
        ' Using Transporte rather than Segunda is what separates these secondary reports from the
        ' primary ones in this group.
        Me.TipoDecisao = eTipoDecisaoSaphReports.Transporte
        Me.NomeAliasTabelaLigacaoouChamado = "CH"
        MinhasTabPage.AddRange(New eTabPage() {eTabPage.Analise, eTabPage.Dados, eTabPage.DadosOrigem})
    End Sub
End Class
