''' <summary>
''' Holds nullable values: two codes, name, order, weight, timestamp and an active flag.
''' </summary>
Public Class FiltroRespostasRecepcao
    Public CodRespostaRecepcao As Integer?
    Public CodQuestaoRecepcao As Integer?
    Public Nome As String
    Public Ordem As Integer?
    Public Peso As Integer?
    Public Timestamp As Integer?
    Public Ativo As Boolean?
End Class
