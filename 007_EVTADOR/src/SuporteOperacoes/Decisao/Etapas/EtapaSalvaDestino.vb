' Saves a destination that has no location code yet and links it to the call. After saving, the
' destination is reloaded and its code is written to the call's CodDestino. The call is then saved
' and reloaded. Errors are logged and returned as a SalvaDestino message.
Namespace SuporteOperacoes.Decisao.Etapas
    Public Class EtapaSalvaDestino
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

                If registro.Destino IsNot Nothing Then
                    ' A destination that already has a CodLocal, or no destination at all, leaves
                    ' everything unchanged.
                    If registro.Destino.CodLocal Is Nothing Then
                        registro.Destino.Salva(registro.Transacao, False)
                        ' CodLocal is read right after Salva, so the save must have filled it for
                        ' this reload and the call link to work.
                        registro.Destino.Carrega(registro.Destino.CodLocal, registro.Transacao)

                        registro.Chamado.CodDestino = registro.Destino.CodLocal
                        registro.Chamado.Salva(registro.Transacao)
                        registro.Chamado.Carrega(registro.Chamado.CodChamado, registro.Transacao)
                    End If
                End If

                Return Nothing

            Catch ex As Exception
                BOUtil.EventMsg(ex, EventLogEntryType.Error, BOUtil.eEventID.RegistroDecisao)

                Return New List(Of RegraMensagemValidacao) From {
                    New RegraMensagemValidacao With {.Escopo = "SalvaDestino", .Mensagem = ex.Message}
                }

            End Try
        End Function

    End Class
End Namespace
