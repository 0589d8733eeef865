''' <summary>
''' Holds only public fields, and every field starts as Nothing until a caller sets it.
''' </summary>
Public Class FiltroFaturamento
    Public CodFaturamento As Integer?
    Public CodFaturamentoI As Integer?
    Public CodFaturamentoF As Integer?
    Public NumeroNotaFiscal As String
    Public CodChamado As Integer?
End Class
