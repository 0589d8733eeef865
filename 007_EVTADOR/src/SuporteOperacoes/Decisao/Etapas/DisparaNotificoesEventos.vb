Imports System.Collections.Generic

Namespace SuporteOperacoes.Decisao.Etapas
    ''' <summary>
    ''' Sends the notifications for the events gathered in registro.FabricaEventos. Failures are
    ''' reported as Informacao messages.
    ''' </summary>
    Public Class DisparaNotificoesEventos
        Implements IEtapaDecisao

        Public Property Ordem As Integer Implements IEtapaDecisao.Ordem

        ''' <summary>
        ''' Succeeds by returning Nothing rather than an empty list, so callers must treat Nothing
        ''' as "no messages".
        ''' </summary>
        Public Function Executa(registro As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IEtapaDecisao.Executa
            Try
                registro.FabricaEventos.EnviaNotificacoes()

                Return Nothing
            Catch ex As Exception
                ' The exception is logged as an Error under the RegistroDecisao event ID before
                ' being turned into a message, so its details are kept in the event log.
                Call BOUtil.EventMsg(ex, EventLogEntryType.Error, BOUtil.eEventID.RegistroDecisao)

                ' Builds one message whose scope is the class name and whose text is the exception
                ' message.
                Return New List(Of RegraMensagemValidacao) From {
                    New RegraMensagemValidacao With {.Escopo = "DisparaNotificoesEventos", .Mensagem = ex.Message, .TipoConfirmacao = eTipoConfirmacao.Informacao}
                }
            End Try
        End Function
    End Class
End Namespace
