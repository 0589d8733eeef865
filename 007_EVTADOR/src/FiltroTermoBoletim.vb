''' <summary>
''' Search filter for BOTermoBoletim.CarregaArray.
''' </summary>
Public Class FiltroTermoBoletim
    Public Ativo As Boolean?
    Public CodTermoBoletim As Integer?
    Public CodTermoBoletimI As Integer?
    Public CodTermoBoletimF As Integer?
    Public Nome As String
    Public Texto As String
End Class
