' Sets up the mean departure-time bar report on RelatorioAPHPrimario at depth 1, averaging with
' MEDIA, with a minute-based Y axis and nine filters led by FaixaDeTempo and MargemDeConfianca.
Imports EVTADOR.Relatorio

Public Class Relatorio511
    Inherits RelatorioAPHPrimario

    Public Sub New(ByVal nome As String, cod As Integer)
        MyBase.New(nome, cod)
        Me.Nome = "511 - Tempo médio partida"
        Me.DisplayName = "511 - Tempo médio partida"

        Me.Profundidade = 1
        Me.Grafico.Tipo = DataVisualization.Charting.SeriesChartType.Bar
        Me.Grafico.ValorIntervaloX = 1.0
        ' Under this format a value of 905 displays as 9:05.
        Me.Grafico.FormatacaoLabel = "#VALY{##:##}"
        Me.Grafico.NomeEixoY = "Tempo médio (minutos)"

        Me.Grafico.MostrarLegenda = False
        Me.Grafico.RelatorioEmMinutos = True
        'Colocar aqui minhas colunas e ordem
        Me.MeusFiltros.AddRange(New Filtros() {Filtros.FaixaDeTempo, Filtros.MargemDeConfianca, Filtros.Turno, Filtros.Hospital, Filtros.DiasdaSemana, Filtros.Servicos, Filtros.Horas, Filtros.Equipes, Filtros.TipoEquipe})
        ' MEDIA makes the figures averages, so each bar height is a mean time rather than a count
        ' as in the TOTAL pie reports.
        Me.TipoAgregacao = Relatorio.Agregacoes.MEDIA
        Me.MostraGrafico = True 'Colocando o gráfico estático mesmo;
        Me.TipoDecisao = eTipoDecisaoSaphReports.Segunda
        Me.NomeAliasTabelaLigacaoouChamado = "CH"
        MinhasTabPage.AddRange(New eTabPage() {eTabPage.Analise, eTabPage.Dados, eTabPage.DadosOrigem})
    End Sub

End Class
