' Marks the patient Finalizado once the call's mission is over and no team is still on it. It
' loads the events for the call and patient and asks BOEvento.MissaoFinalizada whether the
' decision's team has finished. If so, it looks for any team still on a mission for this call and
' patient. When none is found, the patient is saved and reloaded. Errors are logged and returned
' as a VerificaFimMissao message.
Imports EVTADOR.SuporteOperacoes.Decisao.Validacoes
Imports EVTADOR.SuporteOperacoes.Eventos

Namespace SuporteOperacoes.Decisao.Etapas

    Public Class EtapaVerificaFimMissao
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
                ' This is False for a Desalocacao decision or when no team is set. It holds
                ' Nothing only when the comparison itself yields Nothing and a team is set.
                Dim verificaMissao As Boolean? = registro.Decisao.Decisao <> SAPHPBO.Enumeradores.eDecisoes.Desalocacao AndAlso registro.Decisao.CodEquipe.HasValue

                ' Events are loaded unless verificaMissao is False. For example, a non-Desalocacao
                ' decision with team 5 gives True and proceeds.
                If Not verificaMissao.HasValue OrElse verificaMissao.Value Then
                    ' The .Value calls throw when the call or patient has no code, and the Catch
                    ' reports that.
                    Dim eventos = BOEvento.CarregaArray(New FiltroEvento With {.CodChamado = registro.Chamado.CodChamado.Value,
                                                                               .CodPaciente = registro.Paciente.CodPaciente.Value},
                                                        0, registro.Transacao, eDatabases.Producao).ToList

                    ' A Nothing verificaMissao still loads events but can never finalize the
                    ' patient.
                    If BOEvento.MissaoFinalizada(eventos, registro.Decisao.CodEquipe, registro.Transacao) AndAlso verificaMissao.HasValue Then

                        Dim filtro As New FiltroEquipe With
                        {.EmMissaoChamado = registro.Chamado.CodChamado.Value, .CodPaciente = registro.Paciente.CodPaciente, .EmQualquerMissao = True}
                        Dim equipes = BOEquipe.CarregaArray(filtro, 0, registro.Transacao)

                        ' Any team still on any mission for this call and patient keeps the
                        ' patient open.
                        If equipes.Count = 0 Then
                            registro.Paciente.Situacao = eSituacaoPaciente.Finalizado
                            registro.Paciente.Salva(registro.Transacao)
                            registro.Paciente.Carrega(registro.Paciente.CodPaciente, registro.Transacao)
                        End If
                    End If
                End If

                Return Nothing

            Catch ex As Exception
                BOUtil.EventMsg(ex, EventLogEntryType.Error, BOUtil.eEventID.RegistroDecisao)

                Return New List(Of RegraMensagemValidacao) From {
                    New RegraMensagemValidacao With {.Escopo = "VerificaFimMissao", .Mensagem = ex.Message}
                }
            End Try
        End Function

    End Class
End Namespace
