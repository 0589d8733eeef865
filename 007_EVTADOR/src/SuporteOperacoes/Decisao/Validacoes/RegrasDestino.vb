' Validates the destination of a decision record by running a fixed chain of checks and reporting
' only the first one that yields a message. AplicaRegra stores the work data in _dados, and every
' check reads it from there. The checks cover whether a destination is required or forbidden for
' the chosen decision, whether a dispatch or cancellation keeps a consistent hospital, and whether
' the chosen hospital is restricted, lacks the needed specialty or lies in another municipality.
' Those last three raise cancellable confirmations and are skipped once Respondido reports the
' matching answer, so a confirmed record passes them on the next run.
Imports SAPHPBO.Enumeradores
Imports TeldeRex
Imports EVTADOR.Torvilia

Namespace SuporteOperacoes.Decisao.Validacoes
    Partial Public Class RegrasDestino
        Implements IRegraValidacaoDecisao

        ''' <summary>
        ''' Overwritten on every AplicaRegra call and read by all the checks below.
        ''' </summary>
        Private _dados As RegistroDecisaoDadosTrabalho

        Public Property Ordem As Integer Implements IRegraValidacaoDecisao.Ordem

        Public Function AplicaRegra(dados As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoDecisao.AplicaRegra
            _dados = dados

            Dim result As RegraMensagemValidacao = AvaliaRemocaoNecessaria()
            ' If(result, X) evaluates X only when result is Nothing, so later checks, including
            ' the hospital lookups in AvaliaRestricao, run only after every earlier check has
            ' passed. Reordering these lines changes which message wins when several apply.
            result = If(result, AvaliaDespacho())
            result = If(result, AvaliaRemocaoNaoNecessaria())
            result = If(result, AvaliaCancelamento())
            result = If(result, AvaliaRestricao())
            result = If(result, AvaliaEspecialidade())
            result = If(result, AvaliaMunicipioDiferente())
            result = If(result, AvaliaVagaZero())

            ' At most one message is returned, wrapped in a list; Nothing means the destination
            ' passes.
            Return If(result Is Nothing, Nothing, New List(Of RegraMensagemValidacao) From {result})
        End Function

        Private Function AvaliaRemocaoNecessaria() As RegraMensagemValidacao
            If _dados.Decisao.Decisao = eDecisoes.RemocaoNecessariaEPossivel Then
                ' When an incident location is set and its conduct type is CancelaMissao or
                ' SolicitaApoioAMissao, the destination is not required at all. A null TipoConduta
                ' becomes 0 before the enum check.
                If _dados.Decisao.CodIncidenteLocal IsNot Nothing AndAlso {eIncidenteLocais.CancelaMissao, eIncidenteLocais.SolicitaApoioAMissao}.Contains(CType(If(_dados.IncidenteLocal.TipoConduta, 0), eIncidenteLocais)) Then
                    Return Nothing
                End If

                ' A destination without a hospital fails only when the reason is known and is not
                ' HospitalizacaoIndevida. For example, a Destino with no CodHospital and a null
                ' MotivoChamado passes here and also passes the next check.
                If _dados.Destino Is Nothing OrElse (_dados.Destino.CodHospital Is Nothing AndAlso _dados.MotivoChamado IsNot Nothing AndAlso _dados.MotivoChamado <> eMotivo.HospitalizacaoIndevida) Then
                    Return New RegraMensagemValidacao With {.Escopo = "Destino", .Mensagem = ML.Valor("frmChDecisao.msg.015")}
                End If

                ' Destino cannot be null here, because the check above already returned for that
                ' case. For HospitalizacaoIndevida, a destination without a hospital still needs
                ' an address or a reference.
                If (_dados.MotivoChamado IsNot Nothing AndAlso _dados.MotivoChamado = eMotivo.HospitalizacaoIndevida) AndAlso (_dados.Destino.CodHospital Is Nothing AndAlso String.IsNullOrWhiteSpace(_dados.Destino.Endereco) AndAlso String.IsNullOrWhiteSpace(_dados.Destino.Referencia)) Then
                    Return New RegraMensagemValidacao With {.Escopo = "Destino", .Mensagem = ML.Valor("frmChDecisao.msg.038")}
                End If
            End If

            Return Nothing
        End Function

        Private Function AvaliaDespacho() As RegraMensagemValidacao
            If _dados.EhDespacho() Then
                ' The hospital counts as bad only when the reason on the work data is known and
                ' differs from HospitalizacaoIndevida.
                Dim badDestino = _dados.Destino IsNot Nothing AndAlso _dados.Destino.CodHospital IsNot Nothing AndAlso _dados.MotivoChamado IsNot Nothing AndAlso _dados.MotivoChamado <> eMotivo.HospitalizacaoIndevida
                ' The call's own Motivo must also differ from HospitalizacaoIndevida, and
                ' EhEquipeDiferente must hold, before msg.046 is raised.
                If badDestino AndAlso _dados.Chamado.Motivo <> eMotivo.HospitalizacaoIndevida AndAlso _dados.EhEquipeDiferente() Then
                    Return New RegraMensagemValidacao With {
                            .Escopo = "Destino",
                            .Mensagem = ML.Valor("frmChDecisao.msg.046")
                    }
                End If

                Dim badMotivo = _dados.MotivoChamado IsNot Nothing AndAlso _dados.MotivoChamado = eMotivo.HospitalizacaoIndevida
                ' This applies the same address-or-reference rule as in AvaliaRemocaoNecessaria,
                ' but on a dispatch a null Destino also fails.
                If badMotivo AndAlso (_dados.Destino Is Nothing OrElse (_dados.Destino.CodHospital Is Nothing AndAlso String.IsNullOrWhiteSpace(_dados.Destino.Endereco) AndAlso String.IsNullOrWhiteSpace(_dados.Destino.Referencia))) Then
                    Return New RegraMensagemValidacao With {
                            .Escopo = "Destino",
                            .Mensagem = ML.Valor("frmChDecisao.msg.028")
                    }
                End If
            End If

            Return Nothing
        End Function

        Private Function AvaliaRemocaoNaoNecessaria() As RegraMensagemValidacao
            ' On RemocaoNaoNecessaria, any destination hospital is rejected. Only the message
            ' depends on the reason.
            If _dados.Destino IsNot Nothing AndAlso _dados.Decisao.Decisao = eDecisoes.RemocaoNaoNecessaria AndAlso _dados.Destino.CodHospital IsNot Nothing Then
                ' If MotivoChamado is null, the comparison yields Nothing, which counts as false,
                ' so the Else branch and msg.016 are used.
                If _dados.MotivoChamado = eMotivo.HospitalizacaoIndevida Then
                    Return New RegraMensagemValidacao() With {
                        .Escopo = "Destino",
                        .Mensagem = ML.Valor("frmChDecisao.msg.039")
                        }
                Else
                    Return New RegraMensagemValidacao() With {
                        .Escopo = "Destino",
                        .Mensagem = ML.Valor("frmChDecisao.msg.016")
                        }
                End If
            End If

            Return Nothing
        End Function

        Private Function AvaliaCancelamento() As RegraMensagemValidacao
            Dim temHospitalDestino = _dados.Destino IsNot Nothing AndAlso _dados.Destino.CodHospital IsNot Nothing
            ' The outer test is wider than the inner one. Only a Cancelado decision that also has
            ' a destination hospital goes on to compare hospitals.
            If temHospitalDestino OrElse _dados.Decisao.Decisao = eDecisoes.Cancelado Then
                If _dados.Decisao.Decisao = eDecisoes.Cancelado AndAlso temHospitalDestino Then
                    Dim ehHospitalizacaoIndevida = _dados.MotivoChamado IsNot Nothing AndAlso _dados.MotivoChamado = eMotivo.HospitalizacaoIndevida
                    If ehHospitalizacaoIndevida Then
                        Dim destinoChamado = _dados.Chamado.CodDestino
                        ' CodDestino is checked first so that Chamado.Destino is read only when
                        ' the call has a destination. Mudou then compares the call's hospital with
                        ' the decision's hospital.
                        If destinoChamado IsNot Nothing AndAlso BOMisc.Mudou(_dados.Chamado.Destino.CodHospital, _dados.Destino.CodHospital) Then
                            Return New RegraMensagemValidacao With {
                                .Escopo = "Destino",
                                .Mensagem = ML.Valor("frmChDecisao.msg.045")
                            }
                        End If
                    Else
                        ' For any other reason, the comparison is made against the previous
                        ' second-type decision, and it is skipped when there is none.
                        Dim destinoDecisaoTipo2 = _dados.DecisaoTipo2Anterior()
                        If destinoDecisaoTipo2 IsNot Nothing AndAlso BOMisc.Mudou(destinoDecisaoTipo2.Local.CodHospital, _dados.Destino.CodHospital) Then
                            Return New RegraMensagemValidacao With {
                                .Escopo = "Destino",
                                .Mensagem = ML.Valor("frmChDecisao.msg.045")
                            }
                        End If
                    End If
                End If
            End If

            Return Nothing
        End Function

        Private Function AvaliaRestricao() As RegraMensagemValidacao
            If _dados.Decisao.Decisao = eDecisoes.RemocaoNecessariaEPossivel Then
                ' The confirmation is skipped once it has been answered, and also when no
                ' destination hospital is chosen.
                If Not _dados.Respondido(eConfirmacoesDecisao.HospitalComRestricao) AndAlso _dados.Destino?.CodHospital IsNot Nothing Then
                    Dim mensagem = String.Empty
                    Dim validade As Date?
                    Dim bo As New BOHospital
                    Dim boInfo As New BOInfoHospital

                    ' A hospital or info record that fails to load yields no message, so a lookup
                    ' problem never blocks the decision.
                    Try
                        If bo.Carrega(_dados.Destino.CodHospital, _dados.Transacao) Then
                            If bo.CodInfoHospital IsNot Nothing AndAlso boInfo.Carrega(bo.CodInfoHospital, _dados.Transacao) Then
                                ' Only ForaDeAcao with a Validade later than now raises the
                                ' confirmation. An expired, undated or different situation passes.
                                If boInfo.Situacao = eSituacaoHospitais.ForaDeAcao Then
                                    If IsDate(boInfo.Validade) Then
                                        If boInfo.Validade > BOMisc.DataHoraAtual(Nothing, Nothing) Then
                                            mensagem = boInfo.Restricao
                                            validade = boInfo.Validade
                                        Else
                                            Return Nothing
                                        End If
                                    Else
                                        Return Nothing
                                    End If
                                Else
                                    Return Nothing
                                End If
                            Else
                                Return Nothing
                            End If
                        Else
                            Return Nothing
                        End If
                    Catch ex As Exception
                        ' An exception is written to the event log and then treated as a pass.
                        BOUtil.EventMsg(ex.ToString(), EventLogEntryType.Error, BOUtil.eEventID.Indefinido)
                        Return Nothing
                    End Try

                    ' This point is reached only for ForaDeAcao with a future Validade. The
                    ' restriction text and the validity date fill the two placeholders of msg.035.
                    Return New RegraMensagemValidacao With {
                        .Escopo = "Destino.CodHospital",
                        .CodigoConfirmacao = eConfirmacoesDecisao.HospitalComRestricao,
                        .TipoConfirmacao = eTipoConfirmacao.Cancelavel,
                        .Mensagem = String.Format(ML.Valor("frmChDecisao.msg.035"), mensagem, validade)
                    }
                End If
            End If

            Return Nothing
        End Function

        Private Function AvaliaEspecialidade() As RegraMensagemValidacao
            ' This is skipped entirely when TorviliaManager.UtilizarReferencias is on, and also
            ' when no CodTs is set.
            If _dados.Decisao.Decisao = eDecisoes.RemocaoNecessariaEPossivel AndAlso Not TorviliaManager.UtilizarReferencias Then
                If Not _dados.Respondido(eConfirmacoesDecisao.HospitalSemLinhaAtencao) AndAlso _dados.Destino?.CodHospital IsNot Nothing Then
                    If _dados.Decisao.CodTs IsNot Nothing Then
                        Dim especialidade = String.Empty
                        Dim tipo = String.Empty
                        ' A True result means the hospital serves the decision's CodTs, so there
                        ' is nothing to confirm.
                        If BOHospitalEspecialidade.ValidaHospitalEspecialidade(_dados.Destino.CodHospital, _dados.Decisao.CodTs, especialidade, tipo, _dados.Transacao) Then
                            Return Nothing
                        End If

                        ' If no specialty name is available to show, no confirmation is raised.
                        If String.IsNullOrWhiteSpace(especialidade) Then
                            Return Nothing
                        End If

                        Return New RegraMensagemValidacao With {
                                .Escopo = "Destino.CodHospital",
                                .CodigoConfirmacao = eConfirmacoesDecisao.HospitalSemLinhaAtencao,
                                .TipoConfirmacao = eTipoConfirmacao.Cancelavel,
                                .Mensagem = String.Format(ML.Valor("frmChDecisao.msg.036"), especialidade, tipo)
                            }
                    End If
                End If
            End If

            Return Nothing
        End Function

        Private Function AvaliaMunicipioDiferente() As RegraMensagemValidacao
            If _dados.Decisao.Decisao = eDecisoes.RemocaoNecessariaEPossivel Then
                ' Exit Function returns the default Nothing, so an answered confirmation passes.
                If _dados.Respondido(eConfirmacoesDecisao.HospitalMunicipioDiferente) Then
                    Exit Function
                End If

                Dim Parametro = New BOParametro
                ' A null Destino makes this expression Nothing, which the If below treats as
                ' false. The check also needs the RegraDiversos parameter to load with a non-null
                ' ValorString.
                Dim hospitalCidadeDiferente = _dados.Destino?.CodHospital.HasValue AndAlso Parametro.CarregaAK1(eParametros.RegraDiversos, Nothing, Nothing) AndAlso Parametro.ValorString IsNot Nothing

                ' The reason's integer code is searched as a whole number in the parameter. For
                ' example, reason 4 applies when ValorString lists "4", and reason 1 not for "10".
                If hospitalCidadeDiferente AndAlso _dados.MotivoChamado IsNot Nothing AndAlso System.Text.RegularExpressions.Regex.Split(Parametro.ValorString, "\D+").Contains(CStr(CInt(_dados.MotivoChamado))) Then
                    ' The confirmation is raised only when the origin and destination
                    ' neighbourhoods belong to different cities according to Mudou.
                    If BOMisc.Mudou(_dados.Origem.Bairro.CodCidade, _dados.Destino.Bairro.CodCidade) Then
                        Return New RegraMensagemValidacao With {
                            .Escopo = "Destino.CodHospital",
                            .CodigoConfirmacao = eConfirmacoesDecisao.HospitalMunicipioDiferente,
                            .TipoConfirmacao = eTipoConfirmacao.Cancelavel,
                            .Mensagem = ML.Valor("frmChDecisao.msg.048")
                        }
                    End If
                End If
            End If

            Return Nothing
        End Function
    End Class
End Namespace
