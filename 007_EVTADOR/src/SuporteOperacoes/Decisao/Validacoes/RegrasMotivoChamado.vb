Imports EVTADOR.SuporteOperacoes.Enumeradores
Imports SAPHPBO.Enumeradores

Namespace SuporteOperacoes.Decisao.Validacoes

    ''' <summary>
    ''' Rejects a decision that changes the call's motive when the current motive, the call's
    ''' patients, its earlier decisions or its service rule the change out, or when the change is
    ''' not justified.
    ''' </summary>
    Public Class RegrasMotivoChamado
        Implements IRegraValidacaoDecisao

        ''' <summary>
        ''' Ordem is only stored here; nothing in this class reads it.
        ''' </summary>
        Public Property Ordem As Integer Implements IRegraValidacaoDecisao.Ordem

        ''' <summary>
        ''' Holds the data of the current AplicaRegra call for AvaliaTrocaMotivo and is replaced on
        ''' every call, so one instance keeps the state of one evaluation at a time.
        ''' </summary>
        Private _dados As RegistroDecisaoDadosTrabalho

        ''' <summary>
        ''' Returns a list with one message when the motive change is rejected, and Nothing rather
        ''' than an empty list when it passes, so callers must handle Nothing.
        ''' </summary>
        Public Function AplicaRegra(dados As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoDecisao.AplicaRegra

            _dados = dados

            Dim mensagem As RegraMensagemValidacao = Nothing

            mensagem = AvaliaTrocaMotivo()

            If mensagem IsNot Nothing Then
                Return New List(Of RegraMensagemValidacao)({mensagem})
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Runs only when a new motive is given and it differs from the call's current one. Checks
        ''' run in order and the first failure wins, so justification is asked for last.
        ''' </summary>
        Private Function AvaliaTrocaMotivo() As RegraMensagemValidacao

            If _dados.MotivoChamado.HasValue Then
                ' Chamado.Motivo is read with .Value and must be set on the loaded call.
                If BOMisc.Mudou(_dados.Chamado.Motivo.Value, CInt(_dados.MotivoChamado.Value)) Then
                    ' A current motive of SocorroMultiplo blocks any change before any database
                    ' lookup runs.
                    If _dados.Chamado.Motivo.Value = CInt(eMotivo.SocorroMultiplo) Then
                        Return New RegraMensagemValidacao With {.Escopo = "MotivoChamado", .Mensagem = "O motivo de chamado atual não permite alteração!"}
                    ElseIf BOPaciente.CarregaArray(New FiltroPaciente With {.CodChamado = _dados.Chamado.CodChamado.Value}, 2, _dados.Transacao, eDatabases.Producao).Length > 1 Then
                        ' Reached when the patient lookup for this call returns two or more rows;
                        ' a call with one patient or none moves on.
                        Return New RegraMensagemValidacao With {.Escopo = "MotivoChamado", .Mensagem = "Chamados com múltiplos pacientes não podem ter seu motivo alterado!"}
                    ElseIf BODecisao.CarregaArray(New FiltroDecisao With {.CodChamado = _dados.Chamado.CodChamado.Value}, 1, _dados.Transacao, eDatabases.Producao).Any(Function(x) x.CodEquipe.HasValue) Then
                        ' Reached when any earlier decision on the call has CodEquipe set;
                        ' decisions without a team do not block the change.
                        Return New RegraMensagemValidacao With {.Escopo = "MotivoChamado", .Mensagem = "Chamados com decisões prévias envolvendo equipes móveis não podem ter seu motivo alterado!"}
                    Else
                        Dim servicoApoio = New BOServicoApoio
                        ' Chamado.CodServico is read with .Value here, so it must be set on the
                        ' loaded call.
                        If Not servicoApoio.Carrega(_dados.Chamado.CodServico.Value, Nothing) Then
                            ' This message is scoped to Chamado.CodServico, not to the motive,
                            ' because the call's service is what failed to load.
                            Return New RegraMensagemValidacao With {.Escopo = "Chamado.CodServico", .Mensagem = "Serviço do chamado não existe!"}
                        ElseIf servicoApoio.Fluxo(_dados.MotivoChamado.Value) = eServicoFluxo.NaoPermitido Then
                            ' The new motive is checked against the service's flow, not the
                            ' current one; only NaoPermitido rejects, and any other flow value
                            ' passes.
                            Return New RegraMensagemValidacao With {.Escopo = "MotivoChamado", .Mensagem = "Serviço não permite este motivo de chamado!"}
                        ElseIf String.IsNullOrWhiteSpace(_dados.Decisao.Descricao) Then
                            ' Example: a valid change with a Descricao of only spaces still fails
                            ' here.
                            Return New RegraMensagemValidacao With {.Escopo = "Decisao.Descricao", .Mensagem = "Decisão com troca de motivo do chamado precisa ser justificada!"}
                        End If
                    End If
                End If
            End If

            ' Also reached when no new motive is given or it equals the current one, so none of
            ' the checks run.
            Return Nothing
        End Function

    End Class

End Namespace
