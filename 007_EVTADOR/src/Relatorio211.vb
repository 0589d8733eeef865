' Sets up report 211 on top of RelatorioAPHPrimario. After the base constructor runs, Nome is
' overwritten with a fixed title. Totals are drawn as a pie chart without a legend. Six filters
' and three tab pages are registered.
Imports System.Windows.Forms.DataVisualization.Charting
Public Class Relatorio211
    Inherits RelatorioAPHPrimario

    Public Sub New(ByVal nome As String, ByVal cod As Integer)
        MyBase.New(nome, cod)
        Me.Nome = "211 - Missões Socorro por incidente local"
        Me.DisplayName = "211 - Missões Socorro por incidente local"
        Profundidade = 0

        'Parametros do Gráfico
        Me.Grafico.Tipo = SeriesChartType.Pie
        Me.Grafico.ValorIntervaloX = 1
        ' Slice labels use chart keywords for the category, the value with no decimals, and its
        ' share of the total.
        Me.Grafico.FormatacaoLabel = "#VALX - #VALY{N00} (#PERCENT)"
        Me.Grafico.MostrarLegenda = False

        Me.TipoAgregacao = Agregacoes.TOTAL
        Me.MostraGrafico = True

        MeusFiltros.AddRange(New Relatorio.Filtros() {Filtros.Turno, Filtros.Hospital, Filtros.DiasdaSemana, Filtros.Servicos, Filtros.Horas, Filtros.Equipes})
        TipoDecisao = eTipoDecisaoSaphReports.Segunda
        NomeAliasTabelaLigacaoouChamado = "CH"
        MinhasTabPage.AddRange(New eTabPage() {eTabPage.Analise, eTabPage.Dados, eTabPage.DadosOrigem})
    End Sub
End Class
