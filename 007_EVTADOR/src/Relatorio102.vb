' Configures report 102 on RelatorioLigacoes: totals grouped on the Classificação field with a
' legend and MostraGrafico False. Unlike report 101, it adds no Analise tab, only Dados and
' DadosOrigem.
Imports System.Windows.Forms.DataVisualization.Charting

Public Class Relatorio102
    Inherits RelatorioLigacoes

    Public Sub New(nome As String, cod As Integer)
        MyBase.new(nome, cod)
        Me.Nome = "102 - Ligações recebidas - por hora e ramal"
        Me.DisplayName = "102 - por hora / ramal"
        Me.Profundidade = 0
        Me.Grafico.Tipo = SeriesChartType.Pie
        Me.Grafico.ValorIntervaloX = 1
        Me.Grafico.MostrarLegenda = True
        Me.TipoAgregacao = Agregacoes.TOTAL
        Me.MostraGrafico = False
        Me.CampoAgragador = "Classificação"

        Me.MeusFiltros.AddRange({Filtros.Turno,
                                 Filtros.DiasdaSemana,
                                 Filtros.Servicos,
                                 Filtros.Horas})
        Me.TipoDecisao = eTipoDecisaoSaphReports.nenhuma
        Me.NomeAliasTabelaLigacaoouChamado = "LI"
        Me.MinhasTabPage.AddRange({eTabPage.Dados,
                                   eTabPage.DadosOrigem})
        ' Set True as in 103 and 107; report 101 leaves it at the base's value.
        Me.CalculaNumeroDiasSelecionados = True
    End Sub

End Class
