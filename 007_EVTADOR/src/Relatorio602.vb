''' <summary>
''' Configures report 602 on RelatorioOutros with its titles, the "CH" alias and an IntervaloDatas
''' filter, leaving everything else to the base.
''' </summary>
Public Class Relatorio602
    Inherits RelatorioOutros

    Public Sub New(nome As String, cod As Integer)
        MyBase.new(nome, cod)
        Me.Nome = "602 - Relatório Chamados SAPHUS"
        Me.DisplayName = "602 - Relatório Chamados SAPHUS"
        Me.NomeAliasTabelaLigacaoouChamado = "CH"

        Me.MeusFiltros.AddRange({Filtros.IntervaloDatas})
    End Sub
End Class
