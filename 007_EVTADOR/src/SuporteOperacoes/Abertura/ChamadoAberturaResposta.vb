' Result of a call opening: a success flag, the call code and any validation messages.
Namespace SuporteOperacoes.Abertura
Public Class ChamadoAberturaResposta

    Public Property Sucesso As Boolean?
    Public Property CodChamado As Integer?
    Public Property Mensagens As New List(Of RegraMensagemValidacao)

End Class
End Namespace
