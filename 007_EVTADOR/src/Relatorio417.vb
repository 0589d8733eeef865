''' <summary>
''' Configures report 417 entirely in its constructor, and after the base constructor runs, Nome and
''' DisplayName are overwritten with the fixed title whatever nome was passed. It sets a legendless
''' pie chart labelled with category, value and percentage, uses TOTAL aggregation, offers six
''' filters, and uses table alias CH.
''' </summary>
Public Class Relatorio417
    Inherits RelatorioAPHSecundario

    Sub New(ByVal nome As String, ByVal cod As Integer)
        MyBase.New(nome, cod)
        Me.Nome = "417 - Missões Transporte por Destino"
        Me.DisplayName = "417 - Missões Transporte por Destino"
        Me.Profundidade = 0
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
