' Configures report 105 on RelatorioRegulacoes rather than RelatorioLigacoes, but with the same
' hourly column chart, MEDIA aggregation, #VALY{##:##} labels and "LI" table alias as report 104.
Imports System.Windows.Forms.DataVisualization.Charting
Public Class Relatorio105
    Inherits RelatorioRegulacoes

    Public Sub New(nome As String, cod As Integer)
        MyBase.new(nome, cod)
        ' Nome and DisplayName both carry the full title here.
        Me.Nome = "105 - Ligações recebidas – tempo médio por hora (perfil MR)"
        Me.DisplayName = "105 - Ligações recebidas - tempo médio por hora (perfil MR)"
        Me.Profundidade = 0
        Me.Grafico.Tipo = SeriesChartType.Column
        Me.Grafico.ValorIntervaloX = 1
        Me.Grafico.FormatacaoLabel = "#VALY{##:##}"
        Me.Grafico.NomeEixoX = "Horários do dia"
        Me.Grafico.NomeEixoY = "Tempo médio (minutos)"
        Me.Grafico.MostrarLegenda = False
        Me.Grafico.RelatorioEmMinutos = True
        Me.TipoAgregacao = Agregacoes.MEDIA
        Me.MostraGrafico = True
        ' filtros is written in lower case; Visual Basic names are case-insensitive, so it refers
        ' to the same Filtros as in the other reports.
        Me.MeusFiltros.AddRange({filtros.MargemDeConfianca,
                                 filtros.Turno,
                                 filtros.DiasdaSemana,
                                 filtros.Servicos,
                                 filtros.Horas})
        Me.TipoDecisao = eTipoDecisaoSaphReports.nenhuma
        Me.NomeAliasTabelaLigacaoouChamado = "LI"
        Me.MinhasTabPage.AddRange({eTabPage.Analise,
                                   eTabPage.Dados,
                                   eTabPage.DadosOrigem})

    End Sub

End Class
