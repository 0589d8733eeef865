Imports EVTADOR.Relatorio

''' <summary>
''' Configures report 415 in its constructor alone: after the base constructor runs, it replaces the
''' names and sets a totalled pie chart, the filters, the Transporte decision type, the CH table
''' alias and three tabs.
''' </summary>
Public Class Relatorio415
    Inherits RelatorioAPHSecundario

    Public Sub New(ByVal nome As String, cod As Integer)
        MyBase.New(nome, cod)
        ' The nome argument only reaches the base constructor; Nome is overwritten right after it
        ' returns.
        Me.Nome = "415 - APH's Transporte por Causa e Afecção"
        Me.DisplayName = "415 - APH's Transporte por Causa e Afecção"
        ' Profundidade 1, unlike reports 411 to 413, which use 0.
        Me.Profundidade = 1
        Me.Grafico.Tipo = DataVisualization.Charting.SeriesChartType.Pie
        Me.Grafico.FormatacaoLabel = "#VALX - #VALY{N00} (#PERCENT)"
        Me.Grafico.MostrarLegenda = False
        Me.Grafico.ValorIntervaloX = 1
        ' MostraGrafico is not set here, unlike report 222, so whatever value the base class gives
        ' stands.
        Me.TipoAgregacao = Agregacoes.TOTAL
        ' Relatorio.Filtros.Equipes is written fully qualified, but the set matches reports 411 to
        ' 413.
        Me.MeusFiltros.AddRange(New Filtros() {Filtros.Turno, Filtros.Hospital, Filtros.DiasdaSemana, Filtros.Servicos, Filtros.Horas, Relatorio.Filtros.Equipes})
        Me.TipoDecisao = eTipoDecisaoSaphReports.Transporte
        Me.NomeAliasTabelaLigacaoouChamado = "CH"
        MinhasTabPage.AddRange(New eTabPage() {eTabPage.Analise, eTabPage.Dados, eTabPage.DadosOrigem})
    End Sub
End Class
