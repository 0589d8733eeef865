Namespace SuporteOperacoes.Decisao.Validacoes

    ''' <summary>
    ''' Implements the same IRegraValidacaoDecisao contract as the other decision rules, but its
    ''' check is empty, so it adds no messages.
    ''' </summary>
    Public Class RegrasPaciente
        Implements IRegraValidacaoDecisao

        Public Property Ordem As Integer Implements IRegraValidacaoDecisao.Ordem

        Private _dados As RegistroDecisaoDadosTrabalho

        ''' <summary>
        ''' Follows the same shape as the other rules: one message in a list on failure, Nothing
        ''' otherwise; with the current AvaliaPaciente it always returns Nothing.
        ''' </summary>
        Public Function AplicaRegra(dados As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoDecisao.AplicaRegra

            _dados = dados

            Dim mensagem As RegraMensagemValidacao = Nothing

            mensagem = AvaliaPaciente()

            If mensagem IsNot Nothing Then
                Return New List(Of RegraMensagemValidacao)({mensagem})
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Has no checks and always returns Nothing, so this rule passes for every decision.
        ''' </summary>
        Private Function AvaliaPaciente() As RegraMensagemValidacao

            Return Nothing
        End Function

    End Class

End Namespace
