' Configures report 601 on RelatorioOutros: a pie chart drawn from the Nome and Total fields
' without aggregation, with Analise and Dados tabs and ConsultaDadosOrigem False.
Imports System.Windows.Forms.DataVisualization.Charting

Public Class Relatorio601
    Inherits RelatorioOutros

    Public Sub New(nome As String, cod As Integer)
        MyBase.new(nome, cod)
        Me.Nome = "601 - Produção Médicos Reguladores"
        Me.DisplayName = "601 - Produção Médicos Reguladores"
        Me.Profundidade = 0
        ' Among these reports, only this one sets CampoValor; the others leave it to the base.
        Me.CampoAgragador = "Nome"
        Me.CampoValor = "Total"
        Me.Grafico.Tipo = SeriesChartType.Pie
        Me.Grafico.FormatacaoLabel = "#VALX - #VALY{N00} (#PERCENT)"
        Me.Grafico.MostrarLegenda = False
        Me.Grafico.ValorIntervaloX = 1
        Me.TipoAgregacao = Agregacoes.NENHUMA
        Me.MostraGrafico = True
        Me.NomeAliasTabelaLigacaoouChamado = "CH"
        Me.ConsultaDadosOrigem = False
        Me.MinhasTabPage.AddRange({eTabPage.Analise,
                                   eTabPage.Dados})
    End Sub

End Class
