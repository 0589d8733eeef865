' Configures report 101 on RelatorioLigacoes: a totalled pie chart grouped on the Classificação
' field, with its filters and tabs appended to the base's lists.
Imports System.Windows.Forms.DataVisualization.Charting

Public Class Relatorio101
    Inherits RelatorioLigacoes

    Public Sub New(nome As String, cod As Integer)
        MyBase.new(nome, cod)
        ' Assigned after MyBase.New, so this fixed Nome replaces the nome argument.
        Me.Nome = "101 - Ligações recebidas - por classificação"
        Me.DisplayName = "101 - por classificação"
        Me.Profundidade = 0
        Me.Grafico.Tipo = SeriesChartType.Pie
        Me.Grafico.ValorIntervaloX = 1
        Me.Grafico.FormatacaoLabel = "#VALX - #VALY{N00} (#PERCENT)"
        Me.Grafico.MostrarLegenda = False
        Me.TipoAgregacao = Agregacoes.TOTAL
        Me.MostraGrafico = True
        Me.CampoAgragador = "Classificação"

        ' AddRange appends to MeusFiltros rather than replacing it.
        Me.MeusFiltros.AddRange({Filtros.Turno,
                                 Filtros.DiasdaSemana,
                                 Filtros.Servicos,
                                 Filtros.Horas})
        Me.TipoDecisao = eTipoDecisaoSaphReports.nenhuma
        Me.NomeAliasTabelaLigacaoouChamado = "LI"
        Me.MinhasTabPage.AddRange({eTabPage.Analise,
                                   eTabPage.Dados,
                                   eTabPage.DadosOrigem})
    End Sub

End Class
