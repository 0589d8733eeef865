' Configures report 600 on RelatorioOutros with no aggregation, MostraGrafico False, only the
' Dados tab, ConsultaDadosOrigem False and the "CH" table alias.
Imports System.Windows.Forms.DataVisualization.Charting

Public Class Relatorio600
    Inherits RelatorioOutros

    Public Sub New(nome As String, cod As Integer)
        MyBase.new(nome, cod)
        Me.Nome = "600 - BPA SCNES"
        Me.DisplayName = "600 - Relatório BPA para alimentar o SCNES. Portaria 356 de 8/4/2013."
        Me.Profundidade = 0
        Me.Grafico.Tipo = SeriesChartType.Pie
        Me.Grafico.FormatacaoLabel = "#VALX - #VALY{N00} (#PERCENT)"
        Me.Grafico.MostrarLegenda = False
        Me.Grafico.ValorIntervaloX = 1
        Me.TipoAgregacao = Agregacoes.NENHUMA
        Me.MostraGrafico = False
        Me.NomeAliasTabelaLigacaoouChamado = "CH"
        Me.ConsultaDadosOrigem = False
        Me.MinhasTabPage.Add(eTabPage.Dados)
        ' Sets the month count flag rather than the day flag used by 102, 103 and 107. No filters
        ' are added.
        Me.CalculaNumeroMesesSelecionados = True
    End Sub
End Class
