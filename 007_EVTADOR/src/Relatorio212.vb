' Sets up report 212 like report 211, but with Profundidade 1 and a seventh filter, TipoEquipe.
' Its fixed title replaces the name given to the base constructor. Totals are drawn as a pie chart
' with no legend.
Imports System.Windows.Forms.DataVisualization.Charting
Public Class Relatorio212
    Inherits RelatorioAPHPrimario

    Public Sub New(ByVal nome As String, ByVal cod As Integer)
        MyBase.New(nome, cod)
        Me.Nome = "212 - Missões Socorro Enviadas"
        Me.DisplayName = "212 - Missões Socorro Enviadas"
        Profundidade = 1

        'Parametros do Gráfico
        Me.Grafico.Tipo = SeriesChartType.Pie
        Me.Grafico.ValorIntervaloX = 1
        Me.Grafico.FormatacaoLabel = "#VALX - #VALY{N00} (#PERCENT)"
        Me.Grafico.MostrarLegenda = False

        Me.TipoAgregacao = Agregacoes.TOTAL
        Me.MostraGrafico = True

        ' This is the filter list of report 211 plus TipoEquipe.
        MeusFiltros.AddRange(New Relatorio.Filtros() {Filtros.Turno, Filtros.Hospital, Filtros.DiasdaSemana, Filtros.Servicos, Filtros.Horas, Filtros.Equipes, Filtros.TipoEquipe})
        TipoDecisao = eTipoDecisaoSaphReports.Segunda
        NomeAliasTabelaLigacaoouChamado = "CH"
        MinhasTabPage.AddRange(New eTabPage() {eTabPage.Analise, eTabPage.Dados, eTabPage.DadosOrigem})
    End Sub
End Class
