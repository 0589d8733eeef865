' Builds the pie-chart totals report by type, condition and sex on RelatorioAPHPrimario. It
' matches 215 except that Sexo heads the filter list.
Imports EVTADOR.Relatorio

Public Class Relatorio216
    Inherits RelatorioAPHPrimario

    Public Sub New(ByVal nome As String, cod As Integer)
        MyBase.New(nome, cod)
        ' These titles are assigned after MyBase.New, so they take precedence over anything the
        ' base constructor stored in these properties.
        Me.Nome = "216 - APH's Socorro por Tipo, Afecção e Sexo"
        Me.DisplayName = "216 - APH's Socorro por Tipo, Afecção e Sexo"
        Me.Profundidade = 1
        Me.Grafico.Tipo = DataVisualization.Charting.SeriesChartType.Pie
        Me.Grafico.FormatacaoLabel = "#VALX - #VALY{N00} (#PERCENT)"
        Me.Grafico.MostrarLegenda = False
        Me.Grafico.ValorIntervaloX = 1
        Me.TipoAgregacao = Agregacoes.TOTAL
        ' Sexo comes first, followed by the six filters shared with 215.
        Me.MeusFiltros.AddRange(New Filtros() {Relatorio.Filtros.Sexo, Filtros.Turno, Filtros.Hospital, Filtros.DiasdaSemana, Filtros.Servicos, Filtros.Horas, Filtros.Equipes})
        Me.MostraGrafico = True
        Me.TipoDecisao = eTipoDecisaoSaphReports.Segunda
        Me.NomeAliasTabelaLigacaoouChamado = "CH"
        MinhasTabPage.AddRange(New eTabPage() {eTabPage.Analise, eTabPage.Dados, eTabPage.DadosOrigem})
    End Sub
End Class
