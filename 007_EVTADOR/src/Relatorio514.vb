' Configures the mean total-mission-time bar report on RelatorioAPHPrimario, choosing its title
' from TipoSocorroCID and otherwise matching the settings of 516. The title is chosen once, after
' MyBase.New has run, and the same text is stored in both Nome and DisplayName.
Imports EVTADOR.Relatorio

Public Class Relatorio514
    Inherits RelatorioAPHPrimario

    Public Sub New(ByVal nome As String, cod As Integer)
        MyBase.New(nome, cod)

        ' This default title is kept when TipoSocorroCID is Nothing or holds any value other than
        ' TipoSocorro.
        Dim titulo = "514 - Tempo médio total da missão (CID)"
        ' HasValue is checked first because reading Value on an empty nullable throws
        ' InvalidOperationException.
        If TipoSocorroCID.HasValue Then
            If TipoSocorroCID.Value = Relatorio.TipoClientesRelatorio.TipoSocorro Then
                titulo = "514 - Tempo médio total da missão Tipo Socorro"
            End If
        End If
        Me.Nome = titulo
        Me.DisplayName = titulo

        Me.Profundidade = 1
        Me.Grafico.Tipo = DataVisualization.Charting.SeriesChartType.Bar
        Me.Grafico.ValorIntervaloX = 1.0
        Me.Grafico.FormatacaoLabel = "#VALY{##:##}"
        Me.Grafico.NomeEixoY = "Tempo médio (minutos)"
        'Colocar aqui minhas colunas e ordem
        Me.MeusFiltros.AddRange(New Filtros() {Filtros.FaixaDeTempo, Filtros.MargemDeConfianca, Filtros.Turno, Filtros.Hospital, Filtros.DiasdaSemana, Filtros.Servicos, Filtros.Horas, Filtros.Equipes, Filtros.TipoEquipe})
        Me.Grafico.MostrarLegenda = False
        Me.Grafico.RelatorioEmMinutos = True
        Me.TipoAgregacao = Relatorio.Agregacoes.MEDIA
        Me.MostraGrafico = True 'Colocando o gráfico estático mesmo;
        Me.TipoDecisao = eTipoDecisaoSaphReports.Segunda
        Me.NomeAliasTabelaLigacaoouChamado = "CH"
        MinhasTabPage.AddRange(New eTabPage() {eTabPage.Analise, eTabPage.Dados, eTabPage.DadosOrigem})
    End Sub
End Class
