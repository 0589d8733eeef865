' Configures report 221 on top of RelatorioRegulacoes: a pie chart with value and percent labels
' and no legend, total aggregation, five added filters and all three tab pages.
Imports SAPHPBO
Imports System.Windows.Forms.DataVisualization.Charting

Public Class Relatorio221
    Inherits RelatorioRegulacoes

    Public Sub New(nome As String, cod As Integer)
        MyBase.New(nome, cod)

        Me.Nome = "221 - Regulações por observações classificadas"
        DisplayName = "221 - Regulações por observações classificadas"
        Profundidade = 0

        Me.Grafico.Tipo = SeriesChartType.Pie

        ''0;#; ou N 0 casas decimais
        Grafico.FormatacaoLabel = "#VALX - #VALY{N00} (#PERCENT)"
        Grafico.MostrarLegenda = False
        Grafico.ValorIntervaloX = 1
        Me.TipoAgregacao = Agregacoes.TOTAL
        MostraGrafico = True

        ' Code 221 falls into the base constructor's Case Else, so Local and TipoSocorro come
        ' before these five, seven filters in all.
        MeusFiltros.AddRange({Filtros.Turno, Filtros.Hospital, Filtros.DiasdaSemana, Filtros.Servicos, Filtros.Horas})
        TipoDecisao = eTipoDecisaoSaphReports.Segunda
        NomeAliasTabelaLigacaoouChamado = "CH"
        MinhasTabPage.AddRange({eTabPage.Analise, eTabPage.Dados, eTabPage.DadosOrigem})
    End Sub

End Class
