' Configures report 108 on RelatorioLigacoes: an hourly column chart with MEDIA aggregation and
' #VALY{##:##} labels, matching report 104 except for its titles and Y axis name.
Imports System.Windows.Forms.DataVisualization.Charting

Public Class Relatorio108
    Inherits RelatorioLigacoes

    Public Sub New(nome As String, cod As Integer)
        MyBase.new(nome, cod)
        Me.Nome = "108 - Ligações recebidas - tempo médio espera por hora (perfil TARM)"
        Me.DisplayName = "108 - tempo médio espera / hora (perfil TARM)"
        Me.Profundidade = 0
        Me.Grafico.Tipo = SeriesChartType.Column
        Me.Grafico.ValorIntervaloX = 1
        Me.Grafico.FormatacaoLabel = "#VALY{##:##}"
        Me.Grafico.NomeEixoX = "Horários do dia"
        ' The Y axis name gives both minutos and segundos, alongside the #VALY{##:##} label.
        Me.Grafico.NomeEixoY = "Tempo Médio (minutos:segundos)"
        Me.Grafico.MostrarLegenda = False
        Me.Grafico.RelatorioEmMinutos = True
        Me.TipoAgregacao = Agregacoes.MEDIA
        ' MargemDeConfianca is added first, as in 104, 105 and 106.
        Me.MeusFiltros.AddRange({Filtros.MargemDeConfianca,
                                 Filtros.Turno,
                                 Filtros.DiasdaSemana,
                                 Filtros.Servicos,
                                 Filtros.Horas})
        Me.MostraGrafico = True
        Me.TipoDecisao = eTipoDecisaoSaphReports.nenhuma
        Me.NomeAliasTabelaLigacaoouChamado = "LI"
        Me.MinhasTabPage.AddRange({eTabPage.Analise,
                                   eTabPage.Dados,
                                   eTabPage.DadosOrigem})
    End Sub

End Class
