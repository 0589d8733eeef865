' Configures report 210 on top of RelatorioRegulacoes: a pie chart with value and percent labels
' and no legend, total aggregation, five added filters and all three tab pages.
Imports SAPHPBO
Imports System.Windows.Forms.DataVisualization.Charting

Public Class Relatorio210
    Inherits RelatorioRegulacoes

    Public Sub New(nome As String, cod As Integer)
        MyBase.New(nome, cod)

        Me.Nome = "210 - Regulações socorro por Tipo de decisão"
        DisplayName = "210 - Regulações socorro por Tipo de decisão"
        Me.Profundidade = 0

        Grafico.Tipo = SeriesChartType.Pie
        Grafico.ValorIntervaloX = 1

        ''0;#; ou N 0 casas decimais
        Grafico.FormatacaoLabel = "#VALX - #VALY{N00} (#PERCENT)"
        Grafico.MostrarLegenda = False

        Me.TipoAgregacao = Agregacoes.TOTAL
        MostraGrafico = True

        ' Appended after the base constructor has added Local for code 210, giving six filters in
        ' all.
        MeusFiltros.AddRange({Filtros.Turno, Filtros.Hospital, Filtros.DiasdaSemana, Filtros.Servicos, Filtros.Horas})
        ' With Segunda, TipoSocorroCID reads the DiagDemaisSocorros parameter.
        TipoDecisao = eTipoDecisaoSaphReports.Segunda
        NomeAliasTabelaLigacaoouChamado = "CH"
        MinhasTabPage.AddRange({eTabPage.Analise, eTabPage.Dados, eTabPage.DadosOrigem})
    End Sub

End Class
