' When a record controller is present, saves the patient through it inside the shared transaction,
' passing a fresh BOAndamento. It then reloads the patient by CodPaciente. Without a controller
' the step does nothing and succeeds. Exceptions are logged and returned as a single
' SalvaPacienteProntuario message.
Namespace SuporteOperacoes.Decisao.Etapas

    Public Class EtapaSalvaPacienteProntuario
        Implements IEtapaDecisao

        Private _Ordem As Integer

        Public Property Ordem As Integer Implements IEtapaDecisao.Ordem
            Get
                Return _Ordem
            End Get
            Set(value As Integer)
                _Ordem = value
            End Set
        End Property

        Public Function Executa(registro As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IEtapaDecisao.Executa
            Try

                If registro.ProntuarioControlador IsNot Nothing Then
                    registro.ProntuarioControlador.SalvaPaciente(registro.Paciente, New BOAndamento, registro.Transacao)

                    'carrega o paciente após salvar no controlador
                    registro.Paciente.Carrega(registro.Paciente.CodPaciente, registro.Transacao)
                End If

                ' Both the no-controller path and the saved path return Nothing.
                Return Nothing

            Catch ex As Exception
                BOUtil.EventMsg(ex, EventLogEntryType.Error, BOUtil.eEventID.RegistroDecisao)

                Return New List(Of RegraMensagemValidacao) From {
                    New RegraMensagemValidacao With {.Escopo = "SalvaPacienteProntuario", .Mensagem = ex.Message}
                }

            End Try
        End Function

    End Class

End Namespace
