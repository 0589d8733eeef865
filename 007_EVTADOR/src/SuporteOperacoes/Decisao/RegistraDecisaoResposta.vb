' Holds the result of registering a decision: a nullable success flag, a nullable decision code
' and the validation messages that rules append through the helpers.
Namespace SuporteOperacoes.Decisao

    Public Class RegistraDecisaoResposta
        Public Property Sucesso As Boolean?
        Public Property CodDecisao As Integer?
        ReadOnly Property Mensagens As New List(Of RegraMensagemValidacao)

        Friend Sub AdicionaMensagem(ByVal mensagem As RegraMensagemValidacao)
            If mensagem IsNot Nothing Then
                Mensagens.Add(mensagem)
            End If
        End Sub

        Friend Sub AdicionaMensagens(ByVal novasMensagens As List(Of RegraMensagemValidacao))
            Mensagens.AddRange(novasMensagens)
        End Sub

        ''' <summary>
        ''' Returns true when every message is Informacao, including when the list is empty; a
        ''' message of any other confirmation type counts as critical.
        ''' </summary>
        Friend Function SemMensagemCritica() As Boolean
            Return Not Mensagens.Exists(Function(x) x.TipoConfirmacao <> eTipoConfirmacao.Informacao)
        End Function

    End Class

End Namespace
