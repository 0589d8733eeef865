' Runs AvaliaRetorno over the working data and wraps its message in a one-item list, returning
' Nothing when there is no message.
Imports EVTADOR.SuporteOperacoes.Enumeradores

Namespace SuporteOperacoes.Decisao.Validacoes

    Partial Public Class RegrasRetornoTransporte
        Implements IRegraValidacaoDecisao

        Public Property Ordem As Integer Implements IRegraValidacaoDecisao.Ordem

        Private _dados As RegistroDecisaoDadosTrabalho
        Private _usuario As BOUsuario

        Public Function AplicaRegra(dados As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoDecisao.AplicaRegra

            _dados = dados
            ' Cleared on every call so that a user loaded during an earlier call is not reused.
            _usuario = Nothing

            Dim mensagem As RegraMensagemValidacao = Nothing

            mensagem = AvaliaRetorno()

            If mensagem IsNot Nothing Then
                Return New List(Of RegraMensagemValidacao)({mensagem})
            End If

            Return Nothing
        End Function

    End Class

End Namespace
