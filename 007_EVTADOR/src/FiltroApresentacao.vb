''' <summary>
''' Holds only public fields with no logic, and every field starts as Nothing, meaning unset.
''' </summary>
Public Class FiltroApresentacao
    Public Ativo As Boolean?
    Public CodApresentacao As Integer?
    Public CodApresentacaoI As Integer?
    Public CodApresentacaoF As Integer?
    Public Nome As String
    Public Timestamp As Integer?
End Class
