' Sends a push notification for one event to a team's device on a background thread, then records
' the delivery outcome on the event. The caller sets CodEvento and Equipe, optionally handles
' ErroEnvio, and calls Run_TRUE. SendTRUEMessage loads the event and uses NecessitaConfirmacao to
' decide whether confirmation is needed. It then passes the built message to
' EnviaMensagemDiretaFCM, which waits for the send and updates and confirms the event. Failures
' are reported through ErroEnvio, never thrown to the caller.
Option Explicit On
Option Strict On

Imports SAPHPBO

Public Class Notifier
    Public CodEvento As Integer
    Public Msg As String
    Public Equipe As BOEquipe

    Public Event ErroEnvio(msg As String)
    Public Delegate Sub ShowStringMessage(msg As String)
    Public ErrorMessageCallBack As ShowStringMessage

    Private Shared _FCMCredencial As String

    ''' <summary>
    ''' The thread is marked background, so it does not keep the process alive. ErroEnvio is raised
    ''' on this worker thread, so UI handlers must marshal to their own thread.
    ''' </summary>
    Public Sub Run_TRUE()
        Dim notifierTRUE As New Threading.Thread(AddressOf SendTRUEMessage)
        notifierTRUE.IsBackground = True
        notifierTRUE.Start()
    End Sub
    Private Sub SendTRUEMessage()
        Dim localEvent As BOEvento = Nothing
        Dim needAsk As Boolean = False
        Try
            ' A team without a registration id gets no message and no event update. If Equipe is
            ' Nothing, the resulting exception is reported through ErroEnvio.
            If String.IsNullOrWhiteSpace(Equipe.FcmRegistrationId) Then
                Exit Sub
            End If

            localEvent = New BOEvento
            If Not localEvent.Carrega(CodEvento, Nothing, Nothing) Then
                Exit Sub
            End If

            ' needAsk stays False when the event has no decision. The conduct type is passed only
            ' when the decision has a local incident.
            If ((localEvent.CodDecisao IsNot Nothing) AndAlso (localEvent.Decisao.CodIncidenteLocal IsNot Nothing)) Then
                needAsk = NecessitaConfirmacao(CType(localEvent.Evento, Enumeradores.eEventos), CType(localEvent.Decisao.Decisao, Enumeradores.eDecisoes), CType(localEvent.Decisao.IncidenteLocal.TipoConduta, eIncidenteLocais?))
            ElseIf ((localEvent.CodDecisao IsNot Nothing) AndAlso (localEvent.Decisao.CodIncidenteLocal Is Nothing)) Then
                needAsk = NecessitaConfirmacao(CType(localEvent.Evento, Enumeradores.eEventos), CType(localEvent.Decisao.Decisao, Enumeradores.eDecisoes), Nothing)
            End If

            EnviaMensagemDiretaFCM(CriaMensagemFCM(localEvent), localEvent, needAsk)
        Catch ex As Exception
            RaiseEvent ErroEnvio(String.Format("SendTRUEMessage {0}", ex.ToString()))
        End Try
    End Sub
    Private Function CriaMensagemFCM(evento As BOEvento) As FcmV1.NotificacaoSAPHMovel
        ' The flag is True only for Comunicado events, and a missing event type counts as Nenhum.
        ' The recipient is the event's own Equipe, not Me.Equipe.
        Return New FcmV1.NotificacaoSAPHMovel(
            New FcmHelperSAPHMovel(My.Computer.Name), "",
            evento.Evento.GetValueOrDefault(SAPHPBO.Enumeradores.eEventos.Nenhum) = SAPHPBO.Enumeradores.eEventos.Comunicado,
            evento.Equipe.FcmRegistrationId)
    End Function

    Private Sub RegistroEventViewer(EventViewerMsg As String)
        Try
            ' Logging failures are swallowed so they never hide the send result.
            BOUtil.EventMsg(EventViewerMsg, EventLogEntryType.Information, BOUtil.eEventID.Indefinido)
        Catch ex As Exception
            ' Não Fazemos nada caso a mensagem de log de Erro não seja gravada                
        End Try
    End Sub
    ''' <summary>
    ''' Returns True for DirecionaAoEstabelecimento, and for DecisaoCentral with DespachoUsuario or
    ''' RedirecionaEquipe. AutorizacaoEvento returns True only with SolicitaApoioAMissao or
    ''' CancelaMissao; with no conduct type it falls through to False.
    ''' </summary>
    Public Shared Function NecessitaConfirmacao(Evento As Enumeradores.eEventos, Decisao As Enumeradores.eDecisoes, TipoConduta As eIncidenteLocais?) As Boolean
        Select Case Evento
            Case Enumeradores.eEventos.DecisaoCentral
                Select Case Decisao
                    Case Enumeradores.eDecisoes.DespachoUsuario
                        Return True
                    Case Enumeradores.eDecisoes.AutorizacaoEvento
                        If ((TipoConduta IsNot Nothing) AndAlso (TipoConduta = eIncidenteLocais.SolicitaApoioAMissao)) Then
                            Return True
                        ElseIf ((TipoConduta IsNot Nothing) AndAlso (TipoConduta = eIncidenteLocais.CancelaMissao)) Then
                            Return True
                        End If
                    Case Enumeradores.eDecisoes.RedirecionaEquipe
                        Return True
                    Case Else
                End Select
            Case Enumeradores.eEventos.DirecionaAoEstabelecimento
                Return True
            Case Else
        End Select
        Return False
    End Function
    Private Sub EnviaMensagemDiretaFCM(mensagem As FcmV1.NotificacaoSAPHMovel, evt As BOEvento, ExigirConfirmacao As Boolean)
        Dim msgErro As String = String.Empty
        Try
            ' Wait blocks this worker until the asynchronous send finishes. Send failures, wrapped
            ' by Wait, are caught and become msgErro instead of propagating.
            mensagem.Enviar().Wait()
        Catch ex As Exception
            msgErro = String.Format("A COMUNICAÇÃO COM A EQUIPE {0} VIA FCM FALHOU! E:{1}", Me.Equipe.Nome, ex.ToString())
        End Try

        If (Not String.IsNullOrWhiteSpace(msgErro)) Then
            ' On failure the event is reloaded and always confirmed, with ErroRecebido set to
            ' Integer.MaxValue. Only when confirmation was required is SucessoEnvioSmartphone set
            ' to False and ErroEnvio raised.
            evt = New BOEvento()

            If (evt.Carrega(Me.CodEvento, Nothing, Nothing)) Then
                Dim momento As DateTime = BOMisc.DataHoraAtual(Nothing, Nothing)
                evt.Confirmado = momento
                evt.DatahoraEnvioSmartphone = momento
                evt.ErroRecebido = Integer.MaxValue
                evt.MetodoEnvioSmartphone = CType(SAPHPBO.Enumeradores.eMetodoEnvioSmartphone.Viva_Voz, Integer?)

                If ExigirConfirmacao Then
                    evt.SucessoEnvioSmartphone = False

                    RaiseEvent ErroEnvio(msgErro)
                End If

                evt.ConfirmaEvento()
            End If
        ElseIf (ExigirConfirmacao) Then
            ' On success the event is updated only if confirmation was required, reloading into
            ' the same object with ErroRecebido set to 1. Otherwise nothing is recorded or logged.
            If (evt.Carrega(Me.CodEvento, Nothing, Nothing)) Then
                Dim momento As DateTime = BOMisc.DataHoraAtual(Nothing, Nothing)
                evt.Confirmado = momento
                evt.DatahoraEnvioSmartphone = momento
                evt.MetodoEnvioSmartphone = CType(SAPHPBO.Enumeradores.eMetodoEnvioSmartphone.Viva_Voz, Integer?)
                evt.ErroRecebido = 1
                evt.SucessoEnvioSmartphone = True

                evt.ConfirmaEvento()

                Dim msgLog As String = String.Format("SUCESSO! Mensagem enviada via FCM para a Equipe: {0}-{1} Referente ao evento: {2}-{3}", Me.Equipe.CodEquipe, Me.Equipe.Nome, Me.CodEvento, CType(evt.Evento, SAPHPBO.Enumeradores.eEventos))
                RegistroEventViewer(msgLog)
            End If
        End If
    End Sub

End Class
