''' <summary>
''' Search filter for BOAvaliacaoItem.CarregaArray. TipoAvaliacao and CodPaciente are matched on the
''' item's AVALIACOES row.
''' </summary>
Public Class FiltroAvaliacaoItem
    Public CodAvaliacao As Integer?
    Public CodAvaliacaoI As Integer?
    Public CodAvaliacaoF As Integer?
    Public CodAvaliacaoItem As Integer?
    Public CodAvaliacaoItemI As Integer?
    Public CodAvaliacaoItemF As Integer?
    Public CodPaciente As Integer?
    Public CodQuestao As Integer?
    Public CodQuestaoI As Integer?
    Public CodQuestaoF As Integer?
    Public TipoAvaliacao As Integer?
    Public ValorDecimal As Decimal?
    Public ValorDecimalI As Decimal?
    Public ValorDecimalF As Decimal?
    Public ValorInt As Integer?
    Public ValorIntI As Integer?
    Public ValorIntF As Integer?
    Public ValorTexto As String
End Class
