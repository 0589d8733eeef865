''' <summary>
''' Configures report 902 on RelatorioOutros with IntervaloDatas, TipoSocorro, Equipes and Horas
''' filters and the "CH" alias; its final assignment leaves TipoDecisao as Segunda.
''' </summary>
Public Class Relatorio902

    Inherits RelatorioOutros
    Public Sub New(nome As String, cod As Integer)
        MyBase.new(nome, cod)
        Me.Nome = "902 - Mapa Epidemológico"
        Me.DisplayName = "902 - Mapa Epidemológico"

        Me.MeusFiltros.AddRange({Filtros.IntervaloDatas, Filtros.TipoSocorro, Filtros.Equipes, Filtros.Horas})
        Me.TipoDecisao = eTipoDecisaoSaphReports.nenhuma
        Me.NomeAliasTabelaLigacaoouChamado = "CH"
        Me.TipoDecisao = eTipoDecisaoSaphReports.Segunda
    End Sub
End Class
