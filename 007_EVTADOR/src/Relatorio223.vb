' Configures the client-type regulation pie report at depth 1 with totals. It uses the same chart,
' filter and tab settings as 227 and differs from it only in title.
Imports EVTADOR.Relatorio

Public Class Relatorio223
    Inherits RelatorioAPHPrimario

    Public Sub New(ByVal nome As String, cod As Integer)
        MyBase.New(nome, cod)
        Me.Nome = "223 - Regulações de Socorro por Tipo de Cliente"
        Me.DisplayName = "223 - Regulações de Socorro por Tipo de Cliente"
        Me.Profundidade = 1
        Me.Grafico.Tipo = DataVisualization.Charting.SeriesChartType.Pie
        ' With this label, a slice at X "A" and Y 40 reads "A - 40", followed by its percentage of
        ' the pie in brackets.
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
