' Configures report 103 on RelatorioLigacoes: a column chart over the hours of the day with MEDIA
' aggregation, labels showing each Y value without decimals plus its percentage, and the same four
' filters as 101.
Imports System.Windows.Forms.DataVisualization.Charting

Public Class Relatorio103
    Inherits RelatorioLigacoes

    Public Sub New(nome As String, cod As Integer)
        MyBase.new(nome, cod)
        Me.Nome = "103 - Ligações recebidas - média por hora (perfil TARM)"
        Me.DisplayName = "103 - média por hora (perfil TARM)"
        Me.Profundidade = 0
        Me.Grafico.RelatorioEmMinutos = False
        Me.Grafico.Tipo = SeriesChartType.Column
        Me.Grafico.ValorIntervaloX = 1
        Me.Grafico.MostrarLegenda = False
        Me.Grafico.FormatacaoLabel = "#VALY{N00} (#PERCENT)"
        Me.Grafico.NomeEixoX = "Horários do dia"
        Me.Grafico.NomeEixoY = "Número médio de ligações"
        ' Reports 103 and 107 pair MEDIA with CalculaNumeroDiasSelecionados True, set at the end
        ' here. Reports 104, 105, 106 and 108 use MEDIA without it.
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
