' Rejects a decision record that lists any conducts when its decision is APHNaoRealizado or
' Cancelado. AplicaRegra stores the work data in _dados before the private check reads it, so the
' check is only valid when reached through AplicaRegra. A passing record yields Nothing, not an
' empty list.
Imports SAPHPBO.Enumeradores
Imports TeldeRex

Namespace SuporteOperacoes.Decisao.Validacoes
    Public Class RegrasCondutas
        Implements IRegraValidacaoDecisao

        Private _dados As RegistroDecisaoDadosTrabalho

        Public Property Ordem As Integer Implements IRegraValidacaoDecisao.Ordem

        Public Function AplicaRegra(dados As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoDecisao.AplicaRegra
            _dados = dados

            Dim result As RegraMensagemValidacao = AvaliaObrigatoriedade()

            Return If(result Is Nothing, Nothing, New List(Of RegraMensagemValidacao) From {result})
        End Function

        Private Function AvaliaObrigatoriedade() As RegraMensagemValidacao
            ' A null Condutas makes Count evaluate to Nothing, which the If treats as false, so a
            ' missing list passes just like an empty one.
            If _dados.Condutas?.Count > 0 Then
                ' Decisao.Value requires a decision to be set at this point.
                If {eDecisoes.APHNaoRealizado, eDecisoes.Cancelado}.Contains(CType(_dados.Decisao.Decisao.Value, eDecisoes)) Then
                    Return New RegraMensagemValidacao() With {
                        .Escopo = "Condutas",
                        .Mensagem = ML.Valor("frmChDecisao.msg.021")
                    }
                End If
            End If

            Return Nothing
        End Function
    End Class
End Namespace
