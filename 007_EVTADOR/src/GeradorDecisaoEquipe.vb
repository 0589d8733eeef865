' Registers a field team's own decision on its current patient, and adds a new patient to the
' team's call, always as the SAPHMovel user. RegistraDecisao checks the team, patient and call,
' and picks one of three builders by decision kind. The builders fill missing codes from team
' parameters, then registration is retried while the rules ask for confirmations. AdicionaPaciente
' first registers an automatic decision for the current patient when needed, using the shared
' _incluindoPaciente flag to bypass the decision permission. It then creates the new patient and
' switches the team to it inside one transaction.
Imports SAPHPBO.Enumeradores
Imports TeldeRex

#Region "Classes"

''' <summary>
''' Registers team decisions and adds patients as the automatic user SAPHMovel (-2). It acts as the event
''' requester passed to decision registration and to the event factory.
''' </summary>
Public Class GeradorDecisaoEquipe

  Implements ISolicitanteEventos

#Region "Declarações"

  ''' <summary>
  ''' True only while AdicionaPaciente registers its automatic decision, so RegistraDecisao skips
  ''' the MoestraDecisaoEquipe permission check; the Finally there clears it even on failure.
  ''' </summary>
  Private _incluindoPaciente As Boolean = False

#End Region

#Region "Decisões"

  ''' <summary>
  ''' Used only as a fallback when the decision carries no activation code. A missing parameter row
  ''' or empty ValorInt raises an ApplicationException naming the parameter and the team, which
  ''' aborts the registration.
  ''' </summary>
  Private ReadOnly Property Acionamento(ByVal equipe As EVTADOR.BOEquipe) As eCodigoAcionamento
    Get
      Dim parametro_equipe As New BOParametroEquipe

      If parametro_equipe.CarregaAK1(BOParametroEquipe.eParametrosEquipe.SAPHMovelACAcionamento, equipe.CodEquipe, Nothing) AndAlso parametro_equipe.ValorInt.HasValue Then
        Return CType(parametro_equipe.ValorInt, eCodigoAcionamento)
      Else
        Throw New ApplicationException(String.Format("Parâmetro de Equipe {0} não configurado para a equipe {1}.", BOParametroEquipe.eParametrosEquipe.SAPHMovelACAcionamento, equipe.Nome))
      End If
    End Get
  End Property

  ''' <summary>
  ''' Fallback severity, read from the team's SAPHMovelACGravidade parameter. It fails like
  ''' Acionamento when that parameter is not configured.
  ''' </summary>
  Private ReadOnly Property Gravidade(ByVal equipe As EVTADOR.BOEquipe) As eGravidades
    Get
      Dim parametro_equipe As New BOParametroEquipe

      If parametro_equipe.CarregaAK1(BOParametroEquipe.eParametrosEquipe.SAPHMovelACGravidade, equipe.CodEquipe, Nothing) AndAlso parametro_equipe.ValorInt.HasValue Then
        Return parametro_equipe.ValorInt
      Else
        Throw New ApplicationException(String.Format("Parâmetro de Equipe {0} não configurado para a equipe {1}.", BOParametroEquipe.eParametrosEquipe.SAPHMovelACGravidade, equipe.Nome))
      End If
    End Get
  End Property

  ''' <summary>
  ''' Fallback care type, used only when a decision has neither CodTs nor CodCid10. It fails the
  ''' same way when SAPHMovelACTipoSocorro is not configured.
  ''' </summary>
  Private ReadOnly Property TipoSocorro(ByVal equipe As EVTADOR.BOEquipe) As Integer
    Get
      Dim parametro_equipe As New BOParametroEquipe

      If parametro_equipe.CarregaAK1(BOParametroEquipe.eParametrosEquipe.SAPHMovelACTipoSocorro, equipe.CodEquipe, Nothing) AndAlso parametro_equipe.ValorInt.HasValue Then
        Return parametro_equipe.ValorInt
      Else
        Throw New ApplicationException(String.Format("Parâmetro de Equipe {0} não configurado para a equipe {1}.", BOParametroEquipe.eParametrosEquipe.SAPHMovelACTipoSocorro, equipe.Nome))
      End If
    End Get
  End Property

  ''' <summary>
  ''' Builds a second-type decision that copies the team's chosen codes and stamps the current time
  ''' and the SAPHMovel user. It also builds a destination BOLocal on the patient's call with every
  ''' flag off and no return.
  ''' </summary>
  Private Function CarregaDadosRemocaoNecessariaEPossivel(ByVal equipe As BOEquipe, ByVal decisao As BODecisao) As SuporteOperacoes.Decisao.RegistroDecisaoDados
    Dim Dados As New SuporteOperacoes.Decisao.RegistroDecisaoDados

    Dados.Decisao = New BODecisao With {.CodigoAcionamento = decisao.CodigoAcionamento,
                                       .CodEquipe = equipe.CodEquipe,
                                       .CodHospitalDestino = decisao.CodHospitalDestino,
                                       .CodCid10 = decisao.CodCid10,
                                       .CodLocal = Nothing,
                                       .CodPaciente = decisao.CodPaciente,
                                       .CodTs = decisao.CodTs,
                                       .CodUsuario = eUsuariosEspeciais.SAPHMovel,
                                       .DatahoraInicio = BOMisc.DataHoraAtual(),
                                       .Decisao = decisao.Decisao,
                                       .Descricao = decisao.Descricao,
                                       .Gravidade = decisao.Gravidade,
                                       .TipoDecisao = eTipoDecisao.Segunda,
                                       .Medicalizado = False,
                                       .DespachoRapido = False,
                                       .EmVagaZero = False}

    Dados.Destino = New BOLocal With {.CodChamado = decisao.Paciente.CodChamado,
                                     .Datahora = BOMisc.DataHoraAtual(),
                                     .EquipesReservadas = False,
                                     .ContatoFamiliar = False,
                                     .UtilizarAerea = False,
                                     .UtilizarEquipe = False,
                                     .Reagendavel = False,
                                     .Retornar = elocalRetorno.SemRetorno,
                                     .LeitoConfirmado = False}

    Dados.Estacao = equipe.GPSId

    ' The call reason comes from the team's current event decision, not from the decisao argument;
    ' RegistraDecisao has already checked that both refer to the same patient.
    Dados.MotivoChamado = CType(equipe.Evento.Decisao.Paciente.Chamado.Motivo, eMotivo?)

    With Dados

      Dim CodigoAcionamento As Integer? = .Decisao.CodigoAcionamento

      ' Only gaps are filled. A decision without CodigoAcionamento takes the team's
      ' SAPHMovelACAcionamento value; values the team sent are kept.
      If Not CodigoAcionamento.HasValue Then
        .Decisao.CodigoAcionamento = Acionamento(equipe)
      End If

      Dim CodTs As Integer? = .Decisao.CodTs
      Dim CodCid10 As Integer? = .Decisao.CodCid10

      ' A CodTs or a CodCid10 on its own is accepted as is; the team default applies only when
      ' both are missing.
      If Not CodTs.HasValue AndAlso Not CodCid10.HasValue Then
        .Decisao.CodTs = TipoSocorro(equipe)
      End If

      Dim Gravidade As Integer? = .Decisao.Gravidade

      If Not Gravidade.HasValue Then
        .Decisao.Gravidade = Me.Gravidade(equipe)
      End If

      ' Fills the destination from the chosen hospital after the codes are settled.
      .Destino.DadosFromHospital(decisao.CodHospitalDestino, Nothing)

    End With

    Return Dados
  End Function

  ''' <summary>
  ''' Same defaults as the removal case, but with no destination, activation code, hospital or
  ''' local, since the patient stays where they are.
  ''' </summary>
  Private Function CarregaDadosRemocaoNaoNecessaria(ByVal equipe As BOEquipe, ByVal decisao As BODecisao) As SuporteOperacoes.Decisao.RegistroDecisaoDados
    Dim Dados As New SuporteOperacoes.Decisao.RegistroDecisaoDados With {
      .Decisao = New BODecisao With { _
                          .CodCid10 = decisao.CodCid10, _
                          .CodEquipe = equipe.CodEquipe, _
                          .CodPaciente = decisao.CodPaciente, _
                          .CodTs = decisao.CodTs, _
                          .CodUsuario = eUsuariosEspeciais.SAPHMovel, _
                          .DatahoraInicio = BOMisc.DataHoraAtual(), _
                          .Decisao = decisao.Decisao, _
                          .Descricao = decisao.Descricao, _
                          .Gravidade = decisao.Gravidade, _
                          .TipoDecisao = eTipoDecisao.Segunda, _
                          .Medicalizado = False, _
                          .DespachoRapido = False, _
                          .EmVagaZero = False},
      .Estacao = equipe.GPSId}

    Dados.MotivoChamado = CType(equipe.Evento.Decisao.Paciente.Chamado.Motivo, eMotivo?)

    With Dados

      Dim CodTs As Integer? = .Decisao.CodTs
      Dim CodCid10 As Integer? = .Decisao.CodCid10

      If Not CodTs.HasValue AndAlso Not CodCid10.HasValue Then
        .Decisao.CodTs = TipoSocorro(equipe)
      End If

      Dim Gravidade As Integer? = .Decisao.Gravidade

      If Not Gravidade.HasValue Then
        .Decisao.Gravidade = Me.Gravidade(equipe)
      End If

    End With

    Return Dados
  End Function

  ''' <summary>
  ''' Cancellation carries the incident location but no care type, CID or severity, so no team
  ''' parameter is consulted.
  ''' </summary>
  Private Function CarregaDadosCancelarAPH(ByVal equipe As BOEquipe, ByVal decisao As BODecisao) As SuporteOperacoes.Decisao.RegistroDecisaoDados
    Dim Dados As New SuporteOperacoes.Decisao.RegistroDecisaoDados With {
      .Decisao = New BODecisao With { _
                          .CodEquipe = equipe.CodEquipe, _
                          .CodIncidenteLocal = decisao.CodIncidenteLocal, _
                          .CodPaciente = decisao.CodPaciente, _
                          .CodUsuario = eUsuariosEspeciais.SAPHMovel, _
                          .DatahoraInicio = BOMisc.DataHoraAtual(Nothing, Nothing), _
                          .Decisao = decisao.Decisao, _
                          .Descricao = decisao.Descricao, _
                          .TipoDecisao = eTipoDecisao.Segunda, _
                          .Medicalizado = False, _
                          .DespachoRapido = False, _
                          .EmVagaZero = False},
      .Estacao = equipe.GPSId}

    Dados.MotivoChamado = CType(equipe.Evento.Decisao.Paciente.Chamado.Motivo, eMotivo?)

    Return Dados
  End Function

  ''' <summary>
  ''' Validation order matters: permission, active mission, same patient, rescue reason, open
  ''' patient and open call. Each failure throws a localized ApplicationException before anything is
  ''' registered.
  ''' </summary>
  Public Sub RegistraDecisao(ByVal equipe As EVTADOR.BOEquipe, ByVal decisao As EVTADOR.BODecisao)
    Dim dadosDecisao As EVTADOR.SuporteOperacoes.Decisao.RegistroDecisaoDados

    ' Skipped while AdicionaPaciente registers its automatic decision, because that path is
    ' governed by SAPHMovelAdicionarPaciente instead.
    If Not _incluindoPaciente Then
      Dim ParametroDecisao As New BOParametroEquipe

      If Not ParametroDecisao.CarregaAK1(BOParametroEquipe.eParametrosEquipe.MoestraDecisaoEquipe, equipe.CodEquipe, Nothing) OrElse Not ParametroDecisao.ValorBit.GetValueOrDefault(False) Then
        Throw New ApplicationException(ML.Valor("GDE_DecisaoEquipeNaoPodeDecidir"))
      End If
    End If

    ' The team must be on an event that already has a decision.
    If Not equipe.CodEvento.HasValue OrElse Not equipe.Evento.CodDecisao.HasValue Then
      Throw New ApplicationException(ML.Valor("GDE_EquipeForaDeMissao"))
    End If

    ' The decision must name the patient of the team's current decision; a missing code on either
    ' side fails too.
    If Not decisao.CodPaciente.HasValue OrElse Not equipe.Evento.Decisao.CodPaciente.HasValue OrElse Not decisao.CodPaciente.Value.Equals(equipe.Evento.Decisao.CodPaciente) Then
      Throw New ApplicationException(ML.Valor("GDE_DecisaoPacienteIncorreto"))
    End If

    ' Only rescue calls, single (Socorro) or multiple (SocorroMultiplo), can be decided by the team.
    If decisao.Paciente.Chamado.Motivo.Value <> eMotivo.Socorro AndAlso decisao.Paciente.Chamado.Motivo.Value <> eMotivo.SocorroMultiplo Then
      Throw New ApplicationException(ML.Valor("GDE_DecisaoMotivoIncorreto"))
    End If

    If decisao.Paciente.Situacao.Value = eSituacaoPaciente.Finalizado Then
      Throw New ApplicationException(ML.Valor("GDE_DecisaoPacienteFinalizado"))
    End If

    If decisao.Paciente.Chamado.Situacao.Value = eSituacaoChamado.Encerrado Then
      Throw New ApplicationException(ML.Valor("GDE_DecisaoChamadoFinalizado"))
    End If

    Dim respostaDecisao As EVTADOR.SuporteOperacoes.Decisao.RegistraDecisaoResposta = Nothing
    ' This object is the event requester; every other dependency is left unset.
    Dim injetorDependencias As New EVTADOR.BODecisao.InjetorDependencias With {.Solicitante = Me,
                                                                              .BoletimControlador = Nothing,
                                                                              .PCRNotificador = Nothing,
                                                                              .OperacoesTerceirizadas = Nothing,
                                                                              .ProntuarioControlador = Nothing}

    ' Only these three decision kinds have a builder; any other kind is refused.
    If decisao.Decisao = eDecisoes.Cancelado Then
      dadosDecisao = CarregaDadosCancelarAPH(equipe, decisao)
    ElseIf decisao.Decisao = eDecisoes.RemocaoNaoNecessaria Then
      dadosDecisao = CarregaDadosRemocaoNaoNecessaria(equipe, decisao)
    ElseIf decisao.Decisao = eDecisoes.RemocaoNecessariaEPossivel Then
      dadosDecisao = CarregaDadosRemocaoNecessariaEPossivel(equipe, decisao)
    Else
      Throw New ApplicationException(ML.Valor("GDE_DecisaoNaoSuportada"))
    End If

    Dim continuarRegistrandoPeloConfirmar As Boolean = True
    Dim listaMensagemRetorno As New List(Of String)

    ' Each pass registers again. Every Cancelavel or Opcao message is answered True in
    ' Confirmacoes under its code and causes another pass. Nenhuma messages are collected, and
    ' Informacao messages are ignored. The loop ends once a pass asks for no confirmation.
    While dadosDecisao IsNot Nothing AndAlso continuarRegistrandoPeloConfirmar = True

      continuarRegistrandoPeloConfirmar = False
      ' Cleared on every pass, so only the last pass's messages reach the error below.
      listaMensagemRetorno = New List(Of String)

      respostaDecisao = EVTADOR.BODecisao.RegistraDecisao(injetorDependencias, dadosDecisao)

      If respostaDecisao.Mensagens IsNot Nothing Then
        For Each mensagem As SuporteOperacoes.RegraMensagemValidacao In respostaDecisao.Mensagens

          Select Case mensagem.TipoConfirmacao
            Case SuporteOperacoes.eTipoConfirmacao.Cancelavel
              dadosDecisao.Confirmacoes.Add(mensagem.CodigoConfirmacao, New Tuple(Of Boolean, String)(True, mensagem.Mensagem))
              continuarRegistrandoPeloConfirmar = True

            Case SuporteOperacoes.eTipoConfirmacao.Nenhuma
              listaMensagemRetorno.Add(mensagem.Mensagem)

            Case SuporteOperacoes.eTipoConfirmacao.Opcao
              dadosDecisao.Confirmacoes.Add(mensagem.CodigoConfirmacao, New Tuple(Of Boolean, String)(True, mensagem.Mensagem))
              continuarRegistrandoPeloConfirmar = True

            Case SuporteOperacoes.eTipoConfirmacao.Informacao

          End Select

        Next

      End If

    End While

    ' A Sucesso left empty counts as failure. The error text is the last pass's Nenhuma messages,
    ' joined by line breaks.
    If Not respostaDecisao.Sucesso.GetValueOrDefault(False) Then
      Throw New ApplicationException(String.Join(vbCrLf, listaMensagemRetorno))
    End If

  End Sub

#End Region

#Region "Inclusão de paciente"

  ''' <summary>
  ''' Checks, in order, the SAPHMovelAdicionarPaciente permission, an active mission, the same call,
  ''' a rescue reason, an open call and a NoLocal event for the team on that call. Only then does it
  ''' add the patient.
  ''' </summary>
  Public Sub AdicionaPaciente(ByVal equipe As BOEquipe, ByVal codChamado As Integer)
    Dim ParametroPaciente As New BOParametroEquipe
    Dim DecisaoAutomatica As eDecisoes?

    If Not ParametroPaciente.CarregaAK1(BOParametroEquipe.eParametrosEquipe.SAPHMovelAdicionarPaciente, equipe.CodEquipe, Nothing) OrElse Not ParametroPaciente.ValorBit.GetValueOrDefault(False) Then
      Throw New ApplicationException(ML.Valor("GDE_AdPacienteEquipeNaoPodeAdicionarPacientes"))
    End If

    If Not equipe.CodEvento.HasValue OrElse Not equipe.Evento.CodDecisao.HasValue Then
      Throw New ApplicationException(ML.Valor("GDE_AdPacienteEquipeForaDeMissao"))
    End If

    ' codChamado must match the call of the team's current patient.
    If Not equipe.Evento.Decisao.CodPaciente.HasValue OrElse Not codChamado.Equals(equipe.Evento.Decisao.Paciente.CodChamado) Then
      Throw New ApplicationException(ML.Valor("GDE_AdPacienteChamadoDiferente"))
    End If

    If equipe.Evento.Decisao.Paciente.Chamado.Motivo.Value <> eMotivo.Socorro AndAlso equipe.Evento.Decisao.Paciente.Chamado.Motivo.Value <> eMotivo.SocorroMultiplo Then
      Throw New ApplicationException(ML.Valor("GDE_AdPacienteMotivoIncorreto"))
    End If

    If equipe.Evento.Decisao.Paciente.Chamado.Situacao.Value = eSituacaoChamado.Encerrado Then
      Throw New ApplicationException(ML.Valor("GDE_AdPacienteChamadoEncerrado"))
    End If

    Dim filtroEventos As New FiltroEvento With {.CodChamado = codChamado, _
                                                .CodEquipe = equipe.CodEquipe, _
                                                .Evento = eEventos.NoLocal}

    ' The team must have at least one NoLocal event on this call in the production database.
    Dim estaNoLocal As Integer() = BOEvento.CarregaArrayCod(filtroEventos, 0, Nothing, eDatabases.Producao)
    Dim eventoEstaNoLocal As Integer = estaNoLocal.Count
    If eventoEstaNoLocal = 0 Then
      Throw New ApplicationException(ML.Valor("GDE_AdPacienteNaoEstaNoLocal"))
    End If

    Dim decisoesDesteChamado As List(Of BODecisao) = BODecisao.CarregaArray(New FiltroDecisao With {.CodChamado = codChamado, _
      .CodEquipe = equipe.CodEquipe}, 0, Nothing, eDatabases.Producao).ToList

    ' If any of this team's decisions on the call has no patient, the automatic decision step is
    ' skipped.
    Dim adicionado As Boolean = decisoesDesteChamado.Any(Function(d) Not d.CodPaciente.HasValue)

    If Not adicionado Then

      Try
        Me._incluindoPaciente = True

        Dim decisao As New BODecisao With {.CodPaciente = equipe.Evento.Decisao.CodPaciente, _
                                           .CodEquipe = equipe.CodEquipe, _
                                           .Descricao = String.Empty}

        ' A team that is removing or at the destination keeps its current hospital with a removal
        ' decision; otherwise the current patient is closed as not needing removal.
        If {eEventos.Removendo, eEventos.NoDestino}.Contains(CType(equipe.Evento.Evento, eEventos)) Then
          decisao.Decisao = eDecisoes.RemocaoNecessariaEPossivel
          decisao.CodHospitalDestino = equipe.Evento.Decisao.CodHospitalDestino
        Else
          decisao.Decisao = eDecisoes.RemocaoNaoNecessaria
        End If

        RegistraDecisao(equipe, decisao)

        ' Remembered so that a later failure can report that this decision was still created.
        DecisaoAutomatica = decisao.Decisao

      Catch ex As Exception
        Throw New ApplicationException(ML.Valor("") & ex.Message, ex)
      Finally
        Me._incluindoPaciente = False
      End Try

      ' Reloaded so that equipe.Evento reflects the decision just registered before the new
      ' patient is attached.
      equipe.Carrega(equipe.CodEquipe, Nothing)

    End If

    Dim tran As Object = Nothing
    Dim fde As New BOEvento.FabricaDeEventos
    Try

      ' Patient creation, decision lookup and the team's switch run in one transaction, committed
      ' together here and rolled back together in the Catch.
      tran = DBControl.CriaTransacao(eDatabases.Producao)

      Dim novoPaciente As BOPaciente = equipe.Evento.Decisao.Paciente.Chamado.AdicionaPaciente(eUsuariosEspeciais.SAPHMovel, tran)
      ' The first decision found for the new patient is the one the team switches to; First throws
      ' if none exists.
      Dim ultimaDecisao As BODecisao = BODecisao.CarregaArray(New FiltroDecisao With {.CodPaciente = novoPaciente.CodPaciente.Value},
                                   0, tran, eDatabases.Producao).ToList.First

      ' Moves the team to the new patient with a NoLocal event of automation origin, with this
      ' object as requester.
      fde.TrocaPaciente(Me, equipe, eUsuariosEspeciais.SAPHMovel, eOrigensEventos.Automacao, eEventos.NoLocal, ultimaDecisao, tran, Nothing)

      DBControl.FinalizaTransacao(tran, True)

    Catch ex As Exception

      If Not tran Is Nothing Then
        DBControl.FinalizaTransacao(tran, False)
      End If

      ' The automatic decision was registered outside this transaction, so the rollback leaves it
      ' in place and the message says so. Otherwise the original exception is rethrown with its
      ' stack.
      If DecisaoAutomatica.HasValue Then
        Throw New ApplicationException(String.Format("Não foi possível adicionar o paciente, porém uma decisão automática de {0} foi criada para o paciente atual. {1}", BODecisoes.Valor2Texto(DecisaoAutomatica.Value), ex.Message), ex)
      Else
        Throw
      End If

    End Try

  End Sub

#End Region

#Region "Solicitante de eventos"

  Public Sub Notifica(ByVal fde As BOEvento.FabricaDeEventos) Implements ISolicitanteEventos.Notifica

  End Sub

#End Region

End Class

#End Region
