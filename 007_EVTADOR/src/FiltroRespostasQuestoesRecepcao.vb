''' <summary>
''' Holds nullable integers: four codes and a timestamp, each of which may stay Nothing.
''' </summary>
Public Class FiltroRespostasQuestoesRecepcao
    Public CodRespostaQuestaoRecepcao As Integer?
    Public CodRespostaRecepcao As Integer?
    Public CodQuestaoRecepcao As Integer?
    Public CodChamado As Integer?
    Public Timestamp As Integer?
End Class
