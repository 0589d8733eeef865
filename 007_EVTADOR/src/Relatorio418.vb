''' <summary>
''' Configures report 418 in its constructor with the same chart, aggregation, filters, decision
''' type, alias CH and three tab pages as report 417, and only the fixed title and a Profundidade of
''' 1 instead of 0 differ. The title overwrites whatever nome reached the base constructor.
''' </summary>
Public Class Relatorio418
    Inherits RelatorioAPHSecundario

    Sub New(ByVal nome As String, ByVal cod As Integer)
        MyBase.New(nome, cod)
        Me.Nome = "418 - APH's Transporte por Tipo de Cliente"
        Me.DisplayName = "418 - APH's Transporte por Tipo de Cliente"
        Me.Profundidade = 1
        Me.Grafico.Tipo = DataVisualization.Charting.SeriesChartType.Pie
        Me.Grafico.FormatacaoLabel = "#VALX - #VALY{N00} (#PERCENT)"
        Me.Grafico.MostrarLegenda = False
        Me.Grafico.ValorIntervaloX = 1
        Me.TipoAgregacao = Agregacoes.TOTAL
        MeusFiltros.AddRange(New Filtros() {Filtros.Turno, Filtros.Hospital, Filtros.DiasdaSemana, Filtros.Servicos, Filtros.Horas, Filtros.Equipes})
        TipoDecisao = eTipoDecisaoSaphReports.Transporte

        Me.NomeAliasTabelaLigacaoouChamado = "CH"
        Me.MinhasTabPage.AddRange(New eTabPage() {eTabPage.Analise, eTabPage.Dados, eTabPage.DadosOrigem})

    End Sub

End Class
