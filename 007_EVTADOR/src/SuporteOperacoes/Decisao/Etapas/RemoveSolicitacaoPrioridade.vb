' Removes any pending priority request for the call each time a decision is registered, whatever
' the decision is.
Imports System.Collections.Generic

Namespace SuporteOperacoes.Decisao.Etapas
    Public Class RemoveSolicitacaoPrioridade
        Implements IEtapaDecisao

        Public Property Ordem As Integer Implements IEtapaDecisao.Ordem

        Public Function Executa(registro As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IEtapaDecisao.Executa
            Try
                BOSolicitacaoPrioridade.RemoverSolicitacao(registro.Chamado.CodChamado, Nothing)
                Return Nothing
            Catch ex As Exception
                Call BOUtil.EventMsg(ex, EventLogEntryType.Error, BOUtil.eEventID.RegistroDecisao)

                ' A failure is reported as an informational message, at the same level the
                ' notification step uses.
                Return New List(Of RegraMensagemValidacao) From {
                    New RegraMensagemValidacao With {.Escopo = "RemoveSolicitacaoPrioridade", .Mensagem = ex.Message, .TipoConfirmacao = eTipoConfirmacao.Informacao}
                }
            End Try
        End Function
    End Class
End Namespace
