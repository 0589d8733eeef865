' Sets up the mean response-time bar report with the RelatorioAPHPrimario base, depth 1, MEDIA
' aggregation, minute-valued Y and nine filters, the same values that 510 to 514 use.
Imports EVTADOR.Relatorio

Public Class Relatorio516
    Inherits RelatorioAPHPrimario

    Public Sub New(ByVal nome As String, cod As Integer)
        MyBase.New(nome, cod)
        Me.Nome = "516 - Tempo Médio de Resposta"
        Me.DisplayName = "516 - Tempo Médio de Resposta"

        Me.Profundidade = 1
        Me.Grafico.Tipo = DataVisualization.Charting.SeriesChartType.Bar
        Me.Grafico.ValorIntervaloX = 1.0
        ' Under this format a mean of 1502 shows as 15:02, while values below 100 get no leading
        ' digits, so 30 shows as :30.
        Me.Grafico.FormatacaoLabel = "#VALY{##:##}"
        Me.Grafico.NomeEixoY = "Tempo médio (minutos)"
        'Colocar aqui minhas colunas e ordem
        Me.MeusFiltros.AddRange(New Filtros() {Filtros.FaixaDeTempo, Filtros.MargemDeConfianca, Filtros.Turno, Filtros.Hospital, Filtros.DiasdaSemana, Filtros.Servicos, Filtros.Horas, Filtros.Equipes, Filtros.TipoEquipe})
        Me.Grafico.MostrarLegenda = False
        Me.Grafico.RelatorioEmMinutos = True
        Me.TipoAgregacao = Relatorio.Agregacoes.MEDIA
        ' MostraGrafico is forced on here, as in every time report in this group.
        Me.MostraGrafico = True 'Colocando o gráfico estático mesmo;
        Me.TipoDecisao = eTipoDecisaoSaphReports.Segunda
        Me.NomeAliasTabelaLigacaoouChamado = "CH"
        MinhasTabPage.AddRange(New eTabPage() {eTabPage.Analise, eTabPage.Dados, eTabPage.DadosOrigem})
    End Sub

End Class
