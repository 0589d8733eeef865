' Holds one validation message with its scope and an optional confirmation code and type.
Namespace SuporteOperacoes
    Public Class RegraMensagemValidacao

        Public Property Escopo As String
        Public Property Mensagem As String
        Public Property CodigoConfirmacao As Integer?
        Public Property TipoConfirmacao As eTipoConfirmacao

    End Class

End Namespace
