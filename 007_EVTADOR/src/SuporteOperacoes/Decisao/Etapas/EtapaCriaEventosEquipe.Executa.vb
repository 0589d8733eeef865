Imports SAPHPBO.Enumeradores

Namespace SuporteOperacoes.Decisao.Etapas
    Partial Public Class EtapaCriaEventosEquipe

        ''' <summary>
        ''' Creates the decision's event for its team through registro.FabricaEventos, which later
        ''' steps read and notify. A dispatch sends the team (Deslocar) to the decision's place,
        ''' unless it was confirmed without dispatch (its selection was released). A new destination
        ''' for a team already on the patient is told to it (Comunicado). A cancelled, not performed
        ''' or unnecessary service ends the team's part (Cancelado) and closes the patient. A
        ''' decision without a team creates nothing.
        ''' </summary>
        Public Function Executa(registro As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IEtapaDecisao.Executa
            Try
                If registro.Decisao.CodEquipe.HasValue Then
                    ' Decisions made by the team itself (user SAPHMovel) come from the crew's phone.
                    Dim origem As eOrigensEventos = If(registro.Decisao.CodUsuario = eUsuariosEspeciais.SAPHMovel, eOrigensEventos.SAPHMovelService, eOrigensEventos.SAPHCliente)

                    If {eDecisoes.Cancelado, eDecisoes.APHNaoRealizado, eDecisoes.RemocaoNaoNecessaria}.Contains(CType(registro.Decisao.Decisao.Value, eDecisoes)) Then
                        registro.FabricaEventos.CriaCancelado(registro.Solicitante, registro.Equipe, registro.Decisao.CodUsuario, registro.Decisao, origem, "", BOEvento.eChamador.PopulaClasse, registro.Transacao)
                        FinalizaPaciente(registro)
                    ElseIf registro.EhDespacho() AndAlso Not registro.Respondido(eConfirmacoesDecisao.DecisaoSemDespacho) Then
                        registro.FabricaEventos.CriaDeslocar(registro.Solicitante, registro.Equipe, registro.Decisao, registro.Decisao.CodUsuario.Value, origem, Nothing, Nothing, registro.EhApoio(), BOEvento.eChamador.PopulaClasse, registro.Transacao)
                    ElseIf registro.EhDestinoDiferente() Then
                        registro.FabricaEventos.CriaComunicado(registro.Solicitante, registro.Equipe, registro.Decisao, registro.Decisao.CodUsuario, origem, registro.Destino, registro.EhApoio(), "", BOEvento.eChamador.PopulaClasse, registro.Transacao)
                    End If
                End If

                Return Nothing
            Catch ex As Exception
                Call BOUtil.EventMsg(ex, EventLogEntryType.Error, BOUtil.eEventID.RegistroDecisao)

                Return New List(Of RegraMensagemValidacao) From {
                    New RegraMensagemValidacao With {.Escopo = "CriaEventosEquipe", .Mensagem = ex.Message}
                }
            End Try
        End Function
    End Class
End Namespace
