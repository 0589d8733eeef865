' Sets up the pie-chart totals report by type, condition and age band. It reuses the 216 settings,
' with FaixaEtaria inserted after Sexo in the filters.
Imports EVTADOR.Relatorio

Public Class Relatorio217
    Inherits RelatorioAPHPrimario

    Public Sub New(ByVal nome As String, cod As Integer)
        MyBase.New(nome, cod)
        Me.Nome = "217 - APH's Socorro por Tipo, Afecção e Faixa Etária"
        Me.DisplayName = "217 - APH's Socorro por Tipo, Afecção e Faixa Etária"
        Me.Profundidade = 1
        Me.Grafico.Tipo = DataVisualization.Charting.SeriesChartType.Pie
        Me.Grafico.FormatacaoLabel = "#VALX - #VALY{N00} (#PERCENT)"
        Me.Grafico.MostrarLegenda = False
        Me.Grafico.ValorIntervaloX = 1
        Me.TipoAgregacao = Agregacoes.TOTAL
        ' AddRange keeps the array order, so the filters are registered as Sexo, FaixaEtaria and
        ' then the six shared ones.
        Me.MeusFiltros.AddRange(New Filtros() {Filtros.Sexo, Relatorio.Filtros.FaixaEtaria, Filtros.Turno, Filtros.Hospital, Filtros.DiasdaSemana, Filtros.Servicos, Filtros.Horas, Filtros.Equipes})
        Me.MostraGrafico = True
        Me.TipoDecisao = eTipoDecisaoSaphReports.Segunda
        Me.NomeAliasTabelaLigacaoouChamado = "CH"
        MinhasTabPage.AddRange(New eTabPage() {eTabPage.Analise, eTabPage.Dados, eTabPage.DadosOrigem})
    End Sub
End Class
