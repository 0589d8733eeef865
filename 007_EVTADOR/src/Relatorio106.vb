' Configures report 106 on RelatorioRegulacoes with the same hourly column chart, #VALY{##:##}
' labels, MEDIA aggregation and five filters as report 105, titled for waiting time in the Fila
' Regulação.
Imports System.Windows.Forms.DataVisualization.Charting

Public Class Relatorio106
    Inherits RelatorioRegulacoes

    Public Sub New(nome As String, cod As Integer)
        ' MyBase.New runs first, so the values below replace those RelatorioRegulacoes assigned.
        MyBase.new(nome, cod)
        Me.Nome = "106 - Ligações recebidas – tempo espera médio por hora na Fila Regulação"
        Me.DisplayName = "106 - Ligações recebidas - tempo espera médio por hora na Fila Regulação"
        Me.Profundidade = 0
        Me.Grafico.Tipo = SeriesChartType.Column
        Me.Grafico.ValorIntervaloX = 1
        Me.Grafico.FormatacaoLabel = "#VALY{##:##}"
        Me.Grafico.NomeEixoX = "Horários do dia"
        Me.Grafico.NomeEixoY = "Tempo médio (minutos)"
        Me.Grafico.MostrarLegenda = False
        Me.Grafico.RelatorioEmMinutos = True
        Me.MeusFiltros.AddRange({filtros.MargemDeConfianca,
                                 filtros.Turno,
                                 filtros.DiasdaSemana,
                                 filtros.Servicos,
                                 filtros.Horas})
        Me.TipoAgregacao = Agregacoes.MEDIA
        Me.MostraGrafico = True
        Me.TipoDecisao = eTipoDecisaoSaphReports.nenhuma
        Me.NomeAliasTabelaLigacaoouChamado = "LI"
        ' Like the other time-based reports 104, 105 and 108, it leaves
        ' CalculaNumeroDiasSelecionados unset.
        Me.MinhasTabPage.AddRange({eTabPage.Analise,
                                   eTabPage.Dados,
                                   eTabPage.DadosOrigem})
    End Sub
End Class
