' Configures the pie report of transport missions by incident location on RelatorioAPHSecundario.
' It uses totals at depth 0 and the Transporte decision type.
Imports EVTADOR.Relatorio

Public Class Relatorio411
    Inherits RelatorioAPHSecundario

    Public Sub New(ByVal nome As String, cod As Integer)
        MyBase.New(nome, cod)
        Me.Nome = "411 - Missões Transporte por Incidente Local"
        Me.DisplayName = "411 - Missões Transporte por Incidente Local"
        Me.Profundidade = 0
        Me.Grafico.Tipo = DataVisualization.Charting.SeriesChartType.Pie
        Me.Grafico.FormatacaoLabel = "#VALX - #VALY{N00} (#PERCENT)"
        Me.Grafico.MostrarLegenda = False
        Me.Grafico.ValorIntervaloX = 1
        Me.TipoAgregacao = Agregacoes.TOTAL
        ' Unlike the primary reports, this class makes no MostraGrafico assignment, so whether the
        ' chart shows depends on the base class default.
        Me.MeusFiltros.AddRange(New Filtros() {Filtros.Turno, Filtros.Hospital, Filtros.DiasdaSemana, Filtros.Servicos, Filtros.Horas, Filtros.Equipes})
        Me.TipoDecisao = eTipoDecisaoSaphReports.Transporte
        Me.NomeAliasTabelaLigacaoouChamado = "CH"
        MinhasTabPage.AddRange(New eTabPage() {eTabPage.Analise, eTabPage.Dados, eTabPage.DadosOrigem})
    End Sub
End Class
