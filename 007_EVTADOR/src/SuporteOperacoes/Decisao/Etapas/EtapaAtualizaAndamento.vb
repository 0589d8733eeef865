' Brings the call's progress record (BOAndamento) up to date after a decision is registered. The
' step loads the record by call code inside the shared registro.Transacao. If the call is closed,
' the record is deleted. Otherwise the record is filled from the decision, call, patient, team,
' destination and event factory held in registro, and then saved. When no record loads, the step
' does nothing, and any exception is logged and returned as a single validation message.
Imports System.Collections.Generic
Imports SAPHPBO.Enumeradores

Namespace SuporteOperacoes.Decisao.Etapas
    Public Class EtapaAtualizaAndamento
        Implements IEtapaDecisao

        Public Property Ordem As Integer Implements IEtapaDecisao.Ordem

        Public Function Executa(registro As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IEtapaDecisao.Executa
            Try
                Dim andamento As BOAndamento = New BOAndamento()

                ' The whole update depends on CarregaAK1 returning True; without a loaded record,
                ' nothing is created or saved.
                If andamento.CarregaAK1(registro.Chamado.CodChamado, registro.Transacao) Then
                    ' A closed call no longer needs a progress record, so the record is removed
                    ' instead of updated.
                    If registro.Chamado.Situacao = eSituacaoChamado.Encerrado Then
                        andamento.Remove(registro.Transacao)
                    Else
                        With andamento
                            ' With user SAPHMovel and a team set, the team's name is shown as the
                            ' doctor instead of a user's name.
                            If registro.Decisao.CodUsuario = eUsuariosEspeciais.SAPHMovel And registro.Decisao.CodEquipe.HasValue Then
                                andamento.Medico = registro.Equipe.Nome
                            Else
                                .Medico = registro.Decisao.Usuario.Pessoa.Nome
                            End If

                            ' .Value throws if the decision has no code; the Catch turns that into
                            ' the returned message.
                            .CodDecisao = registro.Decisao.CodDecisao.Value
                            .HorarioDecisao = registro.Decisao.Datahora
                            .Situacao = registro.Chamado.Situacao
                            .Motivo = registro.Chamado.Motivo
                            .DecisaoVal = registro.Decisao.Decisao.Value
                            .MontaPaciente1(registro.Paciente.Nome, registro.Paciente.Sexo, registro.Paciente.Idade, registro.Paciente.Meses, registro.Paciente.IdentIgnorada)

                            ' The description is only replaced when the ICD text is non-empty, so
                            ' an empty value keeps what was loaded.
                            If registro.Decisao.TextoTsCid10 <> String.Empty Then
                                .Descricao = registro.Decisao.TextoTsCid10
                            End If

                            If registro.Chamado.CodDestino.HasValue Then
                                .CodDestino = registro.Chamado.CodDestino
                            End If

                            ' When the decision value has a text label, that label becomes
                            ' DecisaoStr.
                            If BODecisoes.Valor2Texto(registro.Decisao.Decisao) <> String.Empty Then
                                .DecisaoStr = BODecisoes.Valor2Texto(registro.Decisao.Decisao)

                                ' And does not short-circuit, so both sides are always evaluated.
                                ' A second decision that keeps regulation becomes "<label>:
                                ' <reason name>".
                                If registro.Decisao.TipoDecisao = eTipoDecisao.Segunda And registro.Decisao.Decisao.Value = eDecisoes.MantemRegulacao Then
                                    .DecisaoStr = String.Format("{0}: {1}", .DecisaoStr, registro.Decisao.MotivoManterRegulacao.Nome)
                                End If
                            End If

                            ' .Value throws when the call has no Motivo.
                            If registro.Chamado.Motivo.Value = eMotivo.Transporte Then
                                Dim oLocal As New BOLocal

                                If oLocal.Carrega(registro.Chamado.CodOrigem, registro.Transacao, Nothing) Then
                                    ' Retornar must parse as an integer; a non-numeric value
                                    ' raises FormatException, which the outer Catch handles.
                                    .SituacaoStr = BOLocalEnumRetorno.Valor2Texto(Integer.Parse(oLocal.Retornar))
                                End If
                            End If

                            ' GPS quality is copied only for a second decision that names a
                            ' destination hospital; in every other case the loaded value stays.
                            If registro.Decisao.TipoDecisao = eTipoDecisao.Segunda AndAlso registro.Decisao.CodHospitalDestino.HasValue Then
                                .GpsQualidade = registro.Destino.GpsQualidade
                            End If

                            .Gravidade = registro.Decisao.Gravidade

                            ' EnviarRegulacao and TriagemInicial also set the event time,
                            ' Regulador leaves it untouched, and any other event leaves all team
                            ' and event fields as loaded.
                            Select Case registro.FabricaEventos.NovoEvento
                                Case eEventos.EnviarRegulacao, eEventos.TriagemInicial
                                    .Equipe = registro.Equipe.Nome
                                    .Evento = BOEventos.Valor2Texto(registro.FabricaEventos.NovoEvento)
                                    .DescEvento = registro.FabricaEventos.Descricao
                                    .HorarioEvento = registro.FabricaEventos.DataHoraExt
                                Case eEventos.Regulador
                                    .Equipe = registro.Equipe.Nome
                                    .Evento = BOEventos.Valor2Texto(registro.FabricaEventos.NovoEvento)
                                    .DescEvento = registro.FabricaEventos.Descricao
                            End Select

                            Dim equipes As Integer = BOAndamento.ContarEquipesAtivasNoChamado(registro.Chamado.CodChamado, registro.Transacao)
                            ' Clamps a negative count to 0; for example, -1 becomes 0 and 2 stays
                            ' 2.
                            .NrEquipes = If(equipes > 0, equipes, 0)
                            .Salva(registro.Transacao)
                        End With
                    End If
                End If

                Return Nothing
            Catch ex As Exception
                Call BOUtil.EventMsg(ex, EventLogEntryType.Error, BOUtil.eEventID.RegistroDecisao)

                ' TipoConfirmacao is not set here, unlike in the notification and priority-request
                ' steps.
                Return New List(Of RegraMensagemValidacao) From {
                    New RegraMensagemValidacao With {.Escopo = "AtualizaAndamento", .Mensagem = ex.Message}
                }
            End Try
        End Function
    End Class
End Namespace
