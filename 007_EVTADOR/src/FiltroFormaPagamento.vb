''' <summary>
''' Holds only public fields, where CodFP is accompanied by CodFPI and CodFPF, all Integer?.
''' </summary>
Public Class FiltroFormaPagamento
    Public Ativo As Boolean?
    Public CodFP As Integer?
    Public CodFPI As Integer?
    Public CodFPF As Integer?
    Public Nome As String
End Class
