''' <summary>
''' Holds nullable integers for three codes, an Exibir value and a timestamp.
''' </summary>
Public Class FiltroQuestoesRecepcaoServicosApoio
    Public CodQuestaoRecepcaoServicosApoio As Integer?
    Public CodQuestaoRecepcao As Integer?
    Public CodServico As Integer?
    Public Exibir As Integer?
    Public Timestamp As Integer?
End Class
