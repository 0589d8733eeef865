' Configures the mean time-to-scene bar report on RelatorioAPHPrimario, averaging with MEDIA at
' depth 1. It sets the same properties as 511, only in a different statement order.
Imports EVTADOR.Relatorio

Public Class Relatorio512
    Inherits RelatorioAPHPrimario

    Public Sub New(ByVal nome As String, cod As Integer)
        MyBase.New(nome, cod)
        Me.Nome = "512 - Tempo médio chegada no local"
        Me.DisplayName = "512 - Tempo médio chegada no local"
        Me.Profundidade = 1
        Me.Grafico.Tipo = DataVisualization.Charting.SeriesChartType.Bar
        Me.Grafico.ValorIntervaloX = 1.0
        ' Digit placeholders fill from the right, so a value of 7 on its own renders as :7 and
        ' 1015 renders as 10:15.
        Me.Grafico.FormatacaoLabel = "#VALY{##:##}"
        Me.Grafico.NomeEixoY = "Tempo médio (minutos)"
        'Colocar aqui minhas colunas e ordem
        Me.MeusFiltros.AddRange(New Filtros() {Filtros.FaixaDeTempo, Filtros.MargemDeConfianca, Filtros.Turno, Filtros.Hospital, Filtros.DiasdaSemana, Filtros.Servicos, Filtros.Horas, Filtros.Equipes, Filtros.TipoEquipe})
        Me.Grafico.MostrarLegenda = False
        Me.Grafico.RelatorioEmMinutos = True
        Me.TipoAgregacao = Relatorio.Agregacoes.MEDIA
        ' MostraGrafico is forced on here, so the bar chart appears whatever the base default is.
        Me.MostraGrafico = True 'Colocando o gráfico estático mesmo;
        Me.TipoDecisao = eTipoDecisaoSaphReports.Segunda
        Me.NomeAliasTabelaLigacaoouChamado = "CH"
        MinhasTabPage.AddRange(New eTabPage() {eTabPage.Analise, eTabPage.Dados, eTabPage.DadosOrigem})
    End Sub

End Class
