''' <summary>
''' Holds nullable integers: three codes, an Exibir value and a timestamp.
''' </summary>
Public Class FiltroQuestoesRecepcaoFatosCausadores
    Public CodQuestaoRecepcaoFatosCausadores As Integer?
    Public CodQuestaoRecepcao As Integer?
    Public CodFato As Integer?
    Public Exibir As Integer?
    Public Timestamp As Integer?
End Class
