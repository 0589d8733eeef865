Namespace SuporteOperacoes.Decisao.Etapas

    Partial Public Class EtapaAtualizaInfoEquipes

        ''' <summary>
        ''' Records the crew of the decision's team against the decision just saved. A team that
        ''' already had a decision for this patient keeps the crew recorded then; a team new to the
        ''' patient gets its current members. A decision without a team records nothing.
        ''' </summary>
        Public Function Executa(registro As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IEtapaDecisao.Executa
            Try
                With registro.Decisao
                    If .CodEquipe.HasValue Then
                        If registro.DecisaoAnterior() Is Nothing Then
                            BOInfoEquipe.GeraDadosDecisao(.CodDecisao.Value, .CodEquipe.Value, .CodUsuario.Value, registro.Transacao)
                        Else
                            BOInfoEquipe.CopiaDadosDecisao(registro.Chamado.CodChamado.Value, registro.Paciente.CodPaciente, .CodDecisao.Value, .CodEquipe.Value, .CodUsuario.Value, registro.Transacao)
                        End If
                    End If
                End With

                Return Nothing
            Catch ex As Exception
                Call BOUtil.EventMsg(ex, EventLogEntryType.Error, BOUtil.eEventID.RegistroDecisao)

                Return New List(Of RegraMensagemValidacao) From {
                    New RegraMensagemValidacao With {.Escopo = "AtualizaInfoEquipes", .Mensagem = ex.Message}
                }
            End Try
        End Function

    End Class

End Namespace
