' Closes the call once its patient is finalized. The call is set to Encerrado, saved and reloaded,
' but only when EncerraChamado also agrees within the shared transaction.
Imports System.Collections.Generic

Namespace SuporteOperacoes.Decisao.Etapas
    Public Class EtapaEncerramentoChamado
        Implements IEtapaDecisao

        Public Property Ordem As Integer Implements IEtapaDecisao.Ordem

        Public Function Executa(registro As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IEtapaDecisao.Executa
            Try
                ' AndAlso means EncerraChamado runs only for finalized patients. Situacao.Value
                ' throws when the status is unset, and that error becomes the returned message.
                If registro.Paciente.Situacao.Value = eSituacaoPaciente.Finalizado AndAlso registro.Chamado.EncerraChamado(registro.Transacao, False) Then
                    registro.Chamado.Situacao = eSituacaoChamado.Encerrado
                    registro.Chamado.Salva(registro.Transacao)
                    registro.Chamado.Carrega(registro.Chamado.CodChamado, registro.Transacao, Nothing)
                End If

                Return Nothing
            Catch ex As Exception
                Call BOUtil.EventMsg(ex, EventLogEntryType.Error, BOUtil.eEventID.RegistroDecisao)

                Return New List(Of RegraMensagemValidacao) From {
                    New RegraMensagemValidacao With {.Escopo = "EncerramentoChamado", .Mensagem = ex.Message}
                }
            End Try
        End Function
    End Class
End Namespace
