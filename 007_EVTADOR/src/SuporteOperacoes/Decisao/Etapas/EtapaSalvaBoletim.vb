' Saves pending bulletin changes inside the shared transaction when a bulletin controller exists
' and the BoletimSalvaComoPendente parameter is on, then reloads the patient. It returns Nothing
' on success. Any exception is logged and returned as a single message scoped SalvaBoletim instead
' of being thrown.
Namespace SuporteOperacoes.Decisao.Etapas
    Public Class EtapaSalvaBoletim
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

                If registro.BoletimControlador IsNot Nothing Then

                    ' With the parameter off, nothing is saved and the step still succeeds.
                    If BOParametro.ExtraiValorBoolean(eParametros.BoletimSalvaComoPendente) Then
                        registro.BoletimControlador.SalvaAlteracoesBoletim(registro.Transacao)

                        'Recarregar o paciente para pegar o Boletim recém criado.
                        registro.Paciente.Carrega(registro.Paciente.CodPaciente, registro.Transacao)

                    End If
                End If

                ' Success is signalled with Nothing, not an empty list.
                Return Nothing

            Catch ex As Exception
                BOUtil.EventMsg(ex, EventLogEntryType.Error, BOUtil.eEventID.RegistroDecisao)

                Return New List(Of RegraMensagemValidacao) From {
                    New RegraMensagemValidacao With {.Escopo = "SalvaBoletim", .Mensagem = ex.Message}
                }

            End Try
        End Function

    End Class
End Namespace
