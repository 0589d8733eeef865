' Configures report 107 on RelatorioRegulacoes: an hourly column chart of average call counts with
' four filters and no MargemDeConfianca, finishing with CalculaNumeroDiasSelecionados set True.
Imports System.Windows.Forms.DataVisualization.Charting

Public Class Relatorio107
    Inherits RelatorioRegulacoes

    Public Sub New(nome As String, cod As Integer)
        MyBase.new(nome, cod)
        Me.Nome = "107 - Ligações recebidas - média por hora (perfil MR)"
        Me.DisplayName = "107 - Ligações recebidas - média por hora (perfil MR)"
        Me.Profundidade = 0
        Me.Grafico.Tipo = SeriesChartType.Column
        Me.Grafico.ValorIntervaloX = 1
        ' {N00} shows the average with no decimals, and unlike 103, no #PERCENT appears.
        Me.Grafico.FormatacaoLabel = "#VALY{N00}"
        Me.Grafico.NomeEixoX = "Horários do dia"
        Me.Grafico.NomeEixoY = "Média do número de ligações"
        Me.Grafico.MostrarLegenda = False
        ' Set False explicitly, as in 103, while the time-based reports 104, 105, 106 and 108 set
        ' it True.
        Me.Grafico.RelatorioEmMinutos = False
        Me.TipoAgregacao = Agregacoes.MEDIA
        Me.MostraGrafico = True
        Me.MeusFiltros.AddRange({Filtros.Turno,
                                 Filtros.DiasdaSemana,
                                 Filtros.Servicos,
                                 Filtros.Horas})
        Me.TipoDecisao = eTipoDecisaoSaphReports.nenhuma
        Me.NomeAliasTabelaLigacaoouChamado = "LI"
        Me.MinhasTabPage.AddRange({eTabPage.Analise,
                                   eTabPage.Dados,
                                   eTabPage.DadosOrigem})
        Me.CalculaNumeroDiasSelecionados = True
    End Sub


End Class
