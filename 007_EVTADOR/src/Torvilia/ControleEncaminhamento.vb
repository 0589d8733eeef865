' Decides, from a regulation decision on a call, whether the patient's referral record should be
' marked for update, marked for removal or left alone, and builds the outbound referral model from
' a stored record. AvaliaDecisao picks an action with AvaliaAcao, then resolves the destination
' hospital through BuscaHospital and BuscaES, and filters the agreement detail with
' AvaliaPactuacaoSelecionada before writing. Records are keyed by patient through CarregaAK1, and
' every marking method stamps HorarioRegistro, sets Acao and resets Erros to 0.
' CriaEncaminhamentoTorvilia reads outside any transaction and signals unusable data with
' EncaminhamentoInvalidoException.
Imports EVTADOR.Torvilia.TorviliaManager
Imports RedeAssistencial.Hidrator.Helper.Torvilia

Namespace Torvilia
    Public Class ControleEncaminhamento
        ''' <summary>
        ''' Thrown only by CriaEncaminhamentoTorvilia when a required piece of the referral cannot
        ''' be loaded or resolved; the message names what was missing.
        ''' </summary>
        Public Class EncaminhamentoInvalidoException
            Inherits Exception

            Public Sub New(message As String)
                MyBase.New(message)
            End Sub
        End Class

        ''' <summary>
        ''' Does nothing unless UtilizarEncaminhamentos is set. The caller's trans is passed to the
        ''' hospital lookup and to both writes, so the marking joins the caller's transaction.
        ''' </summary>
        Public Shared Sub AvaliaDecisao(decisao As BODecisao, paciente As BOPaciente, chamado As BOChamado, detalhe As RedeAssistencial.Modelo.Pactuacao.V1.PactuacaoDetalhe, trans As Object)
            If UtilizarEncaminhamentos Then
                Dim acao = AvaliaAcao(decisao, chamado, trans)

                Dim codHospital As Integer? = Nothing
                Dim es As BOTorviliaES = Nothing
                ' An update needs a resolvable destination. For example, if the call has no
                ' CodDestino, BuscaHospital returns Nothing and the action becomes Remover, so the
                ' stale record is cleared rather than left pointing at an old destination.
                If acao = eAcaoEncaminhamento.Atualizar Then
                    codHospital = BuscaHospital(chamado, trans)
                    es = BuscaES(codHospital)
                    If (codHospital Is Nothing) OrElse (es Is Nothing) Then
                        acao = eAcaoEncaminhamento.Remover
                    End If
                End If

                ' codHospital.Value cannot fail here, because Atualizar survives the step above
                ' only when codHospital is not Nothing.
                If acao = eAcaoEncaminhamento.Atualizar Then
                    If detalhe IsNot Nothing Then
                        ' Keeps the detail only if it belongs to the chosen ES; otherwise it
                        ' becomes Nothing and the specialty and habilitation fields are cleared
                        ' when written.
                        detalhe = AvaliaPactuacaoSelecionada(detalhe, es)
                    End If

                    MarcaAtualizacaoEncaminhamento(decisao, paciente, es, codHospital.Value, detalhe, trans)
                ElseIf acao = eAcaoEncaminhamento.Remover Then
                    MarcaRemocaoEncaminhamento(paciente.CodPaciente, trans)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Only an existing record is marked; if the patient has none, nothing is created. Fields
        ''' other than the marking ones keep their stored values.
        ''' </summary>
        Private Shared Sub MarcaRemocaoEncaminhamento(codPaciente As Integer?, trans As Object)
            Dim encaminhamento As New BOTorviliaEncaminhamento
            If encaminhamento.CarregaAK1(codPaciente, trans) Then

                encaminhamento.HorarioRegistro = BOMisc.DataHoraAtual(trans)
                encaminhamento.Acao = eAcaoEncaminhamento.Remover
                encaminhamento.Erros = 0

                encaminhamento.Salva(trans)
            End If
        End Sub

        ''' <summary>
        ''' Reuses the patient's existing record or starts a new one, setting CodPaciente only in
        ''' the new case. Every referral field is then overwritten, so a Nothing detalhe sets the
        ''' three Id fields to Nothing.
        ''' </summary>
        Private Shared Sub MarcaAtualizacaoEncaminhamento(decisao As BODecisao, paciente As BOPaciente, es As BOTorviliaES, codHospital As Integer, detalhe As RedeAssistencial.Modelo.Pactuacao.V1.PactuacaoDetalhe, trans As Object)
            Dim encaminhamento As New BOTorviliaEncaminhamento
            If encaminhamento.CarregaAK1(paciente.CodPaciente, trans) = False Then
                encaminhamento.CodPaciente = paciente.CodPaciente
            End If
            encaminhamento.CodDecisao = decisao.CodDecisao
            encaminhamento.Cnes = es.Cnes
            encaminhamento.CodHospital = codHospital
            encaminhamento.IdEspecialidade = detalhe?.IdEspecialidade
            encaminhamento.IdHabilitacao = detalhe?.IdHabilitacao
            encaminhamento.IdHabilitacaoGrupo = detalhe?.IdHabilitacaoGrupo

            encaminhamento.HorarioRegistro = BOMisc.DataHoraAtual(trans)
            encaminhamento.Acao = eAcaoEncaminhamento.Atualizar
            encaminhamento.Erros = 0

            encaminhamento.Salva(trans)
        End Sub

        ''' <summary>
        ''' Re-marks an existing record for update without changing any referral data, for example
        ''' after patient data changes.
        ''' </summary>
        Public Shared Sub AtualizaEncaminhamentoSeHouver(CodPaciente As Integer, trans As Object)
            If UtilizarEncaminhamentos Then
                Dim encaminhamento As New BOTorviliaEncaminhamento
                If encaminhamento.CarregaAK1(CodPaciente, trans) Then
                    ' A record holding the Acao written by MarcaRemocaoEncaminhamento is never
                    ' switched back to Atualizar. A missing Acao counts as SemAcao.
                    If encaminhamento.Acao.GetValueOrDefault(eAcaoEncaminhamento.SemAcao) <> eAcaoEncaminhamento.Remover Then
                        ' Only records that already carry an IdEncaminhamento are re-marked; a
                        ' record without one is left untouched.
                        If encaminhamento.IdEncaminhamento IsNot Nothing Then
                            encaminhamento.HorarioRegistro = BOMisc.DataHoraAtual(trans)
                            encaminhamento.Acao = eAcaoEncaminhamento.Atualizar
                            encaminhamento.Erros = 0

                            encaminhamento.Salva(trans)
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Loads patient, decision, procedure, ES and central with a Nothing transaction and maps
        ''' them onto the outbound model. Any missing piece needed to describe the referral raises
        ''' EncaminhamentoInvalidoException instead of returning a partial model.
        ''' </summary>
        Public Shared Function CriaEncaminhamentoTorvilia(enc As BOTorviliaEncaminhamento) As RedeAssistencial.Modelo.Encaminhamento.V1.Encaminhamento
            Dim r As New RedeAssistencial.Modelo.Encaminhamento.V1.Encaminhamento

            Dim central As New BOCentral
            Dim paciente As New BOPaciente
            Dim decisao As New BODecisao
            Dim es As New BOTorviliaES
            Dim proc As New BOTorviliaProcedimento

            ' Tracks which database held the patient; the decision is read from the same one, and
            ' NecessitaCiencia depends on it.
            Dim db = eDatabases.Producao

            ' Falls back to DataWarehouse when the patient is not in Producao; absent from both
            ' raises an exception.
            If Not paciente.Carrega(enc.CodPaciente, Nothing) Then
                paciente.CurrentDB = eDatabases.DataWarehouse
                If paciente.Carrega(enc.CodPaciente, Nothing) Then
                    db = eDatabases.DataWarehouse
                Else
                    Throw New EncaminhamentoInvalidoException("Paciente não encontrado.")
                End If
            End If
            decisao.CurrentDB = db
            If Not decisao.Carrega(enc.CodDecisao, Nothing) Then
                Throw New EncaminhamentoInvalidoException("Decisão não encontrada.")
            End If

            ' The procedure lookup below reaches through decisao.Equipe, so a decision without a
            ' team cannot yield a procedure.
            If decisao.CodEquipe Is Nothing Then
                Throw New EncaminhamentoInvalidoException($"Sem equipe na decisão do chamado {paciente.CodChamado.GetValueOrDefault}. Impossível determinar o procedimento.")
            End If

            ' The procedure is chosen by the call's Motivo and whether the team type is
            ' medicalized, with a missing Medicalizada flag counting as not medicalized.
            If Not proc.CarregaAK1(paciente.Chamado.Motivo, decisao.Equipe.TipoEquipe.Medicalizada.GetValueOrDefault(False), Nothing) Then
                Throw New EncaminhamentoInvalidoException($"Procedimento não associado ao tipo de chamado e tipo de equipe do chamado {paciente.CodChamado.GetValueOrDefault}.")
            End If

            r.Chamado = paciente.CodChamado
            r.IdadeAnos = paciente.Idade
            r.IdadeMeses = paciente.Meses
            ' A missing IdentIgnorada flag counts as False, so the real name is sent.
            If paciente.IdentIgnorada.GetValueOrDefault(False) Then
                r.NomePaciente = "Identidade Ignorada"
            Else
                r.NomePaciente = paciente.Nome
            End If
            r.Sexo = paciente.Sexo
            r.HorarioEncaminhamento = decisao.Datahora
            r.Gravidade = decisao.Gravidade
            r.Motivo = paciente.Chamado.Motivo
            r.CienciaEncaminhamento = decisao.CienteViewer
            r.VagaZero = decisao.EmVagaZero

            ' The destination Cnes and entry-door id come from the ES keyed by the stored
            ' CodHospital.
            es.CarregaAK1(enc.CodHospital, Nothing)
            r.CnesDestino = es.Cnes
            r.IdEsPortaEntrada = es.IdESPortaEntrada

            ' The default central supplies both the origin client name and the Cnes used as origin
            ' outside Transporte.
            central.CarregaPadrao(Nothing)
            r.NomeClienteOrigem = central.Nome
            r.CnesCentral = central.Cnes

            ' For Transporte, the origin is the call's origin hospital if it has one. In every other
            ' case the origin is the central's own Cnes.
            If paciente.Chamado.Motivo = eMotivo.Transporte Then
                If paciente.Chamado.Origem.CodHospital Is Nothing Then
                    r.CnesOrigem = central.Cnes
                Else
                    Dim esOrigem As New BOTorviliaES
                    ' For Transporte, an origin hospital that has no ES record cannot be mapped to
                    ' a Cnes, so the referral is rejected.
                    If Not esOrigem.CarregaAK1(paciente.Chamado.Origem.CodHospital, Nothing) Then
                        Throw New EncaminhamentoInvalidoException($"Hospital origem do chamado {paciente.CodChamado.GetValueOrDefault} não integrado ao TORVILIA.")
                    Else
                        r.CnesOrigem = esOrigem.Cnes
                    End If
                End If
            Else
                r.CnesOrigem = central.Cnes
            End If

            r.Procedimento = proc.Procedimento
            ' The ids come from the stored record, so they already reflect the Cnes match done by
            ' AvaliaPactuacaoSelecionada when the record was marked.
            r.IdEspecialidade = enc.IdEspecialidade
            r.IdHabilitacao = enc.IdHabilitacao
            r.IdHabilitacaoGrupo = enc.IdHabilitacaoGrupo

            ' Acknowledgement is needed only for a patient found in Producao whose decision has no
            ' CienteViewer, whose Situacao (default Aberto) is not Finalizado, and whose call (situation
            ' default Aguardando) is neither interrupted nor closed.
            r.NecessitaCiencia = db = eDatabases.Producao AndAlso decisao.CienteViewer Is Nothing AndAlso paciente.Situacao.GetValueOrDefault(eSituacaoPaciente.Aberto) <> eSituacaoPaciente.Finalizado AndAlso Not {eSituacaoChamado.Interrompido, eSituacaoChamado.Encerrado}.Contains(CType(paciente.Chamado.Situacao.GetValueOrDefault(eSituacaoChamado.Aguardando), eSituacaoChamado))
            ' For example, a patient found only in DataWarehouse always yields NecessitaCiencia
            ' False, whatever the decision and situations hold.
            Return r
        End Function

        ''' <summary>
        ''' Returns the detail only when its Cnes equals the ES's Cnes; a differing Cnes or a
        ''' Nothing detail gives Nothing.
        ''' </summary>
        Private Shared Function AvaliaPactuacaoSelecionada(detalhe As RedeAssistencial.Modelo.Pactuacao.V1.PactuacaoDetalhe, es As BOTorviliaES) As RedeAssistencial.Modelo.Pactuacao.V1.PactuacaoDetalhe
            If detalhe IsNot Nothing AndAlso detalhe.Cnes = es.Cnes Then
                Return detalhe
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns Nothing for a Nothing code or a hospital without an ES record. The lookup uses a
        ''' Nothing transaction, even though AvaliaDecisao holds one.
        ''' </summary>
        Private Shared Function BuscaES(codHospital As Integer?) As BOTorviliaES
            If codHospital IsNot Nothing Then
                Dim es As New BOTorviliaES
                If es.CarregaAK1(codHospital, Nothing) Then
                    Return es
                End If
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Resolves the hospital through the call's destination local. Returns Nothing when the
        ''' call has no destination, the local cannot be loaded, or the local has no CodHospital.
        ''' </summary>
        Private Shared Function BuscaHospital(chamado As BOChamado, trans As Object) As Integer?
            If chamado.CodDestino IsNot Nothing Then
                Dim local As New BOLocal
                If local.Carrega(chamado.CodDestino, trans) Then
                    If local.CodHospital IsNot Nothing Then
                        Return local.CodHospital
                    End If
                End If
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' For Socorro and SocorroMultiplo, only TipoDecisao Segunda acts. RemocaoNaoNecessaria,
        ''' APHNaoRealizado and Cancelado remove, RemocaoNecessariaEPossivel updates, and
        ''' MantemRegulacao removes only when the local incident has TipoConduta CancelaMissao.
        ''' Transporte does the same without the TipoDecisao check and also updates on
        ''' IntervencaoNecessariaEPossivel. Every other Motivo removes.
        ''' </summary>
        Private Shared Function AvaliaAcao(decisao As BODecisao, chamado As BOChamado, trans As Object) As eAcaoEncaminhamento
            ' SemAcao stays when no branch sets an action, for example Socorro with a TipoDecisao
            ' other than Segunda, or MantemRegulacao without a cancelling incident, so
            ' AvaliaDecisao then writes nothing.
            Dim acao As eAcaoEncaminhamento = eAcaoEncaminhamento.SemAcao

            Select Case CType(chamado.Motivo, eMotivo)
                Case eMotivo.Socorro, eMotivo.SocorroMultiplo
                    If decisao.TipoDecisao = eTipoDecisao.Segunda Then
                        Select Case CType(decisao.Decisao, SAPHPBO.Enumeradores.eDecisoes)
                            Case SAPHPBO.Enumeradores.eDecisoes.RemocaoNaoNecessaria, SAPHPBO.Enumeradores.eDecisoes.APHNaoRealizado, SAPHPBO.Enumeradores.eDecisoes.Cancelado
                                acao = eAcaoEncaminhamento.Remover
                            Case SAPHPBO.Enumeradores.eDecisoes.RemocaoNecessariaEPossivel
                                acao = eAcaoEncaminhamento.Atualizar
                            Case SAPHPBO.Enumeradores.eDecisoes.MantemRegulacao
                                ' Runs only when the decision has a CodIncidenteLocal; the
                                ' incident is read without the caller's transaction.
                                If decisao.CodIncidenteLocal Is Nothing = False Then
                                    Dim incidente As New BOIncidenteLocal
                                    If incidente.Carrega(decisao.CodIncidenteLocal, Nothing) AndAlso
                                    incidente.TipoConduta = eIncidenteLocais.CancelaMissao Then
                                        acao = eAcaoEncaminhamento.Remover
                                    End If
                                End If
                        End Select
                    End If
                Case eMotivo.Transporte
                    Select Case CType(decisao.Decisao, SAPHPBO.Enumeradores.eDecisoes)
                        Case SAPHPBO.Enumeradores.eDecisoes.RemocaoNaoNecessaria, SAPHPBO.Enumeradores.eDecisoes.APHNaoRealizado, SAPHPBO.Enumeradores.eDecisoes.Cancelado
                            acao = eAcaoEncaminhamento.Remover
                        Case SAPHPBO.Enumeradores.eDecisoes.IntervencaoNecessariaEPossivel, SAPHPBO.Enumeradores.eDecisoes.RemocaoNecessariaEPossivel
                            acao = eAcaoEncaminhamento.Atualizar
                        Case SAPHPBO.Enumeradores.eDecisoes.MantemRegulacao
                            ' Same incident check as the Socorro branch: only a loaded incident
                            ' whose TipoConduta is CancelaMissao turns MantemRegulacao into a
                            ' removal.
                            If decisao.CodIncidenteLocal Is Nothing = False Then
                                Dim incidente As New BOIncidenteLocal
                                If incidente.Carrega(decisao.CodIncidenteLocal, Nothing) AndAlso
                                incidente.TipoConduta = eIncidenteLocais.CancelaMissao Then
                                    acao = eAcaoEncaminhamento.Remover
                                End If
                            End If
                    End Select
                Case Else
                    acao = eAcaoEncaminhamento.Remover
            End Select

            Return acao
        End Function
    End Class
End Namespace
