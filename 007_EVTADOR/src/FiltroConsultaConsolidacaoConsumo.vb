''' <summary>
''' Date? and Integer? are the same Nullable types the other filters spell out.
''' </summary>
Public Class FiltroConsultaConsolidacaoConsumo

#Region "Declarações"
    Public HorarioRegistroI As Date?
    Public HorarioRegistroF As Date?
    Public CodMT As Integer?
    Public CodEquipe As Integer?
    Public Codigo As String
    Public Lote As String
#End Region

End Class
