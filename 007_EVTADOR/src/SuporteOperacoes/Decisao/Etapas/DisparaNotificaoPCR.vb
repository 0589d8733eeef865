' Runs as a decision step that starts an alert notification for the decision's patient when the
' decision has AtivarSaphPCR set, then returns at once without waiting for the notification to
' finish.
Imports System.Collections.Generic
Imports System.Threading.Tasks

Namespace SuporteOperacoes.Decisao.Etapas
    Public Class DisparaNotificaoPCR
        Implements IEtapaDecisao

        Public Property Ordem As Integer Implements IEtapaDecisao.Ordem

        Public Function Executa(registro As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IEtapaDecisao.Executa
            Try
                ' GetValueOrDefault(False) treats an unset flag as False, so no notification is
                ' sent.
                If registro.Decisao.AtivarSaphPCR.GetValueOrDefault(False) Then
                    ' The task is not awaited, so an exception raised inside it, including from
                    ' CodPaciente.Value, never reaches the Catch below.
                    Task.Factory.StartNew(Sub()
                                              registro.PCRNotificador.EnviaNotificacaoAlertaPCR(registro.Decisao.CodPaciente.Value)
                                          End Sub)
                End If

                Return Nothing
            Catch ex As Exception
                Call BOUtil.EventMsg(ex, EventLogEntryType.Error, BOUtil.eEventID.RegistroDecisao)

                ' Only a failure while starting the task ends up here, and it comes back as an
                ' informational message.
                Return New List(Of RegraMensagemValidacao) From {
                    New RegraMensagemValidacao With {.Escopo = "DisparaNotificaoPCR", .Mensagem = ex.Message, .TipoConfirmacao = eTipoConfirmacao.Informacao}
                }
            End Try
        End Function
    End Class
End Namespace
