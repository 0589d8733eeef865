''' <summary>
''' Holds nullable values: code, name, order, a MotivoChExibir number, timestamp and an active flag.
''' </summary>
Public Class FiltroQuestoesRecepcao
    Public CodQuestaoRecepcao As Integer?
    Public Nome As String
    Public Ordem As Integer?
    Public MotivoChExibir As Integer?
    Public Timestamp As Integer?
    Public Ativo As Boolean?
End Class
