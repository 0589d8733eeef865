' Sets up report 213 with the same settings as report 212, differing only in its title. That title
' overwrites Nome after the base constructor has run.
Imports System.Windows.Forms.DataVisualization.Charting
Public Class Relatorio213
    Inherits RelatorioAPHPrimario

    Public Sub New(ByVal nome As String, ByVal cod As Integer)
        MyBase.New(nome, cod)
        Me.Nome = "213 - Missões socorro enviadas em apoio"
        Me.DisplayName = "213 - Missões socorro enviadas em apoio"
        Profundidade = 1

        'Parametros do Gráfico
        Me.Grafico.Tipo = SeriesChartType.Pie
        Me.Grafico.ValorIntervaloX = 1
        ' Each label shows the category, the value as a whole number and its percentage of the
        ' pie.
        Me.Grafico.FormatacaoLabel = "#VALX - #VALY{N00} (#PERCENT)"
        Me.Grafico.MostrarLegenda = False

        Me.TipoAgregacao = Agregacoes.TOTAL
        Me.MostraGrafico = True

        MeusFiltros.AddRange(New Relatorio.Filtros() {Filtros.Turno, Filtros.Hospital, Filtros.DiasdaSemana, Filtros.Servicos, Filtros.Horas, Filtros.Equipes, Filtros.TipoEquipe})
        TipoDecisao = eTipoDecisaoSaphReports.Segunda
        NomeAliasTabelaLigacaoouChamado = "CH"
        MinhasTabPage.AddRange(New eTabPage() {eTabPage.Analise, eTabPage.Dados, eTabPage.DadosOrigem})
    End Sub
End Class
