' Moves one call and all of its related records from the Producao database into the DataWarehouse
' database, then deletes them from Producao. Executa drives the flow: Prod_Carrega_Chamado and
' Prod_Carrega_DemaisDados fill the shared fields with the call's records, DW_Salva writes them in
' the DataWarehouse transaction, and Prod_Salva removes them in the Producao transaction. The
' Shared fields carry data between these steps, so the loaders must run before either saver.
' Because all state is Shared, two concurrent Executa runs would overwrite each other's data.
' Dictionaries keyed by local, decision and event codes hold child records, so savers and removers
' walk parents and children the same way.
Imports EVTADOR.APP192
Imports EVTADOR.Torvilia.ControleEncaminhamento
Imports EVTADOR.PCR
Imports EVTADOR.SAPHUS
Imports EVTADOR.SOSDaldaren
Imports SAPHPBO.Enumeradores
Imports TeldeRex

Public Class ManagerMigracaoChamadosWorker
	Private Shared logs As List(Of Tuple(Of String, System.Diagnostics.EventLogEntryType))

	''' <summary>
	''' Holds the call being migrated. Prod_Carrega_Chamado replaces it and Executa's Finally sets
	''' it to Nothing, so it is valid only during one Executa run.
	''' </summary>
	Private Shared oChamado As New BOChamado
	''' <summary>
	''' Holds the call's distance row. Prod_Carrega_DemaisDados replaces it only when the
	''' BOChamadoDistancia table exists in Producao. DW_SalvaDistancia and Prod_Salva act on it only
	''' when CodChamado has a value.
	''' </summary>
	Private Shared oChamadoDistancia As New BOChamadoDistancia
	Private Shared lstLigacoes As List(Of BOLigacao)
	Private Shared lstPacientes As List(Of BOPaciente)
	Private Shared lstLocais As List(Of BOLocal)
	Private Shared lstDecisoes As List(Of BODecisao)
	''' <summary>
	''' Keyed by CodLocal. The loader adds an entry, possibly an empty list, for every local in
	''' lstLocais. DW_Salva_Locais_LocaisEquipes and Prod_Salva index it directly, so a local
	''' without a key would throw KeyNotFoundException.
	''' </summary>
	Private Shared dicLocaisEquipes As New Dictionary(Of Integer, List(Of BOLocalEquipe))
	''' <summary>
	''' This dictionary and the next three are keyed by CodDecisao. Each decision in lstDecisoes
	''' gets an entry in all four, even when its list is empty, because the savers and Prod_Salva
	''' index them without checking.
	''' </summary>
	Private Shared dicDecisaoCondutas As New Dictionary(Of Integer, List(Of BODecisaoConduta))
	Private Shared dicDecisaoInfoEquipes As New Dictionary(Of Integer, List(Of BOInfoEquipe))
	Private Shared dicDecisaoInfoEquipeEquipamentos As New Dictionary(Of Integer, List(Of BOInfoEquipeEquipamento))
	Private Shared dicDecisaoEventos As New Dictionary(Of Integer, List(Of BOEvento))
	''' <summary>
	''' Keyed by CodEvento. It holds the teams loaded with the event as filter, and
	''' DW_Salva_Decisao_Eventos refuses to migrate any event that has at least one such team.
	''' </summary>
	Private Shared dicDecisaoEventoEquipes As New Dictionary(Of Integer, List(Of BOEquipe))
	Private Shared lstObservacoes As List(Of BOObservacao)
	Private Shared lstAnexos As List(Of BOAnexo)
	Private Shared lstClassificacaoChamados As List(Of BOClassificacaoChamado)
	''' <summary>
	''' CodOrigem and CodDestino hold the call's origin and destination apart from oChamado. The
	''' call row is inserted into DataWarehouse without them, and DW_Salva writes them back onto a
	''' reloaded copy after every other record has been saved.
	''' </summary>
	Private Shared CodOrigem As Integer?
	Private Shared CodDestino As Integer?
	Private Shared lstFaturamento As List(Of BOFaturamento)
	Private Shared lstChTerceirizadas As List(Of BOChamadoTerceirizada)
	Private Shared lstAlertaTerceirizada As List(Of BOAlertaTerceirizada)
	Private Shared lstAlertaCerca As List(Of BOAlertaCerca)
	Private Shared lstAlertaCercaUsuarios As List(Of BOAlertaCercaUsuario)
	Private Shared lstAlertaCercaComentarios As List(Of BOAlertaCercaComentario)
	Private Shared lstChamadosGtLoc As List(Of BOChamadoGtLoc)

	''' <summary>
	''' The volunteer, evaluation, term and bulletin lists below are rebuilt for each call and
	''' filled only from the call's patients.
	''' </summary>
	Private Shared lstVoluntarios As List(Of EVTADOR.PCR.BOPCRPacienteVoluntario)
	Private Shared lstInfoVoluntarios As List(Of EVTADOR.PCR.BOPCRInfoVoluntario)
	Private Shared lstRespostasQuestoesRecepcao As List(Of BORespostasQuestoesRecepcao)
	Private Shared lstAvaliacoes As List(Of BOAvaliacao)
	Private Shared lstAvaliacoesItens As List(Of BOAvaliacaoItem)
	Private Shared lstAvaliacoesNovas As List(Of BOAvaliacaoNova)
	Private Shared lstTermosPacientes As List(Of BOTermoPaciente)
	Private Shared lstTermosAssinaturas As List(Of BOTermoAssinatura)
	Private Shared lstImpressoesBoletins As List(Of BOImpressaoBoletim)

	Private Shared lstAppConversasCompletadas As List(Of BOAPPConversaCompletada)
	Private Shared lstAppLigacoesCompletadas As List(Of BOAPPLigacaoCompletada)
	Private Shared lstAppChamados As List(Of BOAPPChamado)
	Private Shared lstConversasMensagens As List(Of BOConversaMensagem)

	''' <summary>
	''' These four lists are loaded, saved and removed only when BOSOSDaldaren.ModuloSOSInstalado is
	''' True.
	''' </summary>
	Private Shared lstSOSLigacoesCompletadas As List(Of BOSOSLigacaoCompletada)
	Private Shared lstSOSChamados As List(Of BOSOSChamado)
	Private Shared lstSOSSatisfacaoRespostas As List(Of BOSOSSatisfacaoResposta)
	Private Shared lstSOSSatisfacaoRespostasItens As List(Of BOSOSSatisfacaoRespostaItem)

	''' <summary>
	''' Loaded per call and removed from Producao in Prod_Salva. DW_Salva writes nothing from this
	''' list.
	''' </summary>
	Private Shared lstPrescricoesNovas As List(Of BOPrescricoesNovas)

	''' <summary>
	''' Inserts each loaded record into DataWarehouse unless Carrega on a fresh object already finds
	''' its code in the DataWarehouse transaction. When an ApplicationException message contains
	''' WErroJaCadastradoM, the item is skipped. Any other ApplicationException propagates to
	''' Executa, which rolls back both transactions. Most savers below repeat this check-then-insert
	''' pattern.
	''' </summary>
	Private Shared Sub DW_Salva_Ligacoes(Optional ByVal _Trans As Object = Nothing)
		For Each oLigacao In lstLigacoes
			Try
				Dim oLigacaoCorrente As New BOLigacao
				If oLigacaoCorrente.Carrega(oLigacao.CodLigacao, _Trans) = False Then
					oLigacao.Salva(_Trans, False)
				End If
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") Then
					Continue For
				Else
					Throw
				End If
			End Try
		Next
	End Sub
	Private Shared Sub DW_Salva_Pacientes(Optional ByVal _Trans As Object = Nothing)
		For Each oPaciente In lstPacientes
			Try
				Dim oPacienteLocal As New BOPaciente
				If oPacienteLocal.Carrega(oPaciente.CodPaciente, _Trans) = False Then
					oPaciente.Salva(_Trans)
				End If
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") Then
					Continue For
				Else
					Throw
				End If
			End Try
		Next
	End Sub
	''' <summary>
	''' Unlike the plain savers, an exception carrying the WErroJaCadastradoM marker does not skip
	''' the rest of the iteration. The local's team links are still saved afterwards, so children
	''' migrate even when the local already exists in DataWarehouse. bPodeTransporteSemDestino is
	''' passed straight to BOLocal.Salva.
	''' </summary>
	Private Shared Sub DW_Salva_Locais(ByVal bPodeTransporteSemDestino As Boolean, Optional ByVal _Trans As Object = Nothing)
		For Each oLocal In lstLocais
			Try
				Dim oLocalCorrente As New BOLocal
				If oLocalCorrente.Carrega(oLocal.CodLocal, _Trans, Nothing) = False Then
					oLocal.Salva(_Trans, bPodeTransporteSemDestino)
				End If
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") = False Then
					Throw
				End If
			End Try
			DW_Salva_Locais_LocaisEquipes(oLocal, _Trans)
		Next
	End Sub
	Private Shared Sub DW_Salva_Locais_LocaisEquipes(ByVal oLocal As BOLocal, Optional ByVal _Trans As Object = Nothing)
		' Needs an entry for oLocal.CodLocal in dicLocaisEquipes. CodLocalEquipe.Value throws if a
		' loaded link has no code.
		For Each oLocalEquipe In dicLocaisEquipes(oLocal.CodLocal)
			Try
				Dim oLocalEquipeCorrente As New BOLocalEquipe
				If oLocalEquipeCorrente.Carrega(oLocalEquipe.CodLocalEquipe.Value, _Trans) = False Then
					oLocalEquipe.Salva(_Trans)
				End If
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") Then
					Continue For
				Else
					Throw
				End If
			End Try
		Next
	End Sub
	''' <summary>
	''' Same pattern as DW_Salva_Locais: a decision that is already present still has its children
	''' processed. For each decision, the order is conducts, team info, team equipment, then events.
	''' </summary>
	Private Shared Sub DW_Salva_Decisoes(Optional ByVal _Trans As Object = Nothing)
		For Each oDecisao In lstDecisoes
			Try
				Dim oDecisaoCorrente As New BODecisao
				If oDecisaoCorrente.Carrega(oDecisao.CodDecisao, _Trans, Nothing) = False Then
					oDecisao.Salva(_Trans)
				End If
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") = False Then
					Throw
				End If
			End Try
			DW_Salva_Decisao_Condutas(oDecisao, _Trans)
			DW_Salva_Decisao_InfoEquipes(oDecisao, _Trans)
			DW_Salva_Decisao_InfoEquipesEquipamentos(oDecisao, _Trans)
			DW_Salva_Decisao_Eventos(oDecisao, _Trans)
		Next
	End Sub
	''' <summary>
	''' Conduct links are not saved from the loaded objects. Each one is rebuilt as a new
	''' BODecisaoConduta with only CodDecisao and CodConduta. There is no Carrega check, so
	''' duplicates are recognised only through the WErroJaCadastradoM marker, and here any exception
	''' type is inspected. The outer handler leaves quietly on the marker and rethrows everything
	''' else, including a KeyNotFoundException when the decision has no entry.
	''' </summary>
	Private Shared Sub DW_Salva_Decisao_Condutas(ByVal oDecisao As BODecisao, Optional ByVal _Trans As Object = Nothing)
		Try
			For Each oDecisaoConduta In dicDecisaoCondutas(oDecisao.CodDecisao)
				Try
					Dim oDecisaoCondutaLocal As New BODecisaoConduta With {
						.CodDecisao = oDecisaoConduta.CodDecisao, .CodConduta = oDecisaoConduta.CodConduta
					}
					oDecisaoCondutaLocal.Salva(_Trans)
				Catch ex As Exception
					If ex.Message.Contains("WErroJaCadastradoM") Then
						Continue For
					Else
						Throw
					End If
				End Try
			Next
		Catch ex As Exception
			If ex.Message.Contains("WErroJaCadastradoM") Then
				Exit Try
			Else
				Throw
			End If
		End Try
	End Sub
	''' <summary>
	''' Team info rows are saved without a Carrega check. A duplicate is recognised only when the
	''' exception message carries the marker.
	''' </summary>
	Private Shared Sub DW_Salva_Decisao_InfoEquipes(ByVal oDecisao As BODecisao, Optional ByVal _Trans As Object = Nothing)
		For Each oInfoEquipe In dicDecisaoInfoEquipes(oDecisao.CodDecisao)
			Try
				oInfoEquipe.Salva(_Trans)
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") Then
					Continue For
				Else
					Throw
				End If
			End Try
		Next
	End Sub
	''' <summary>
	''' Same rule as the team info saver: there is no existence lookup, and only the marker lets an
	''' item be skipped.
	''' </summary>
	Private Shared Sub DW_Salva_Decisao_InfoEquipesEquipamentos(ByVal oDecisao As BODecisao, Optional ByVal _Trans As Object = Nothing)
		For Each oInfoEquipeEquipamento In dicDecisaoInfoEquipeEquipamentos(oDecisao.CodDecisao)
			Try
				oInfoEquipeEquipamento.Salva(_Trans)
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") Then
					Continue For
				Else
					Throw
				End If
			End Try
		Next
	End Sub
	Private Shared Sub DW_Salva_Decisao_Eventos(ByVal oDecisao As BODecisao, Optional ByVal _Trans As Object = Nothing)
		For Each oEvento In dicDecisaoEventos(oDecisao.CodDecisao)

			' This check sits outside the Try, so the exception is never mistaken for a duplicate.
			' If any team was loaded for the event, the whole migration aborts and the first
			' team's name appears in the message. Executa then rolls back both transactions and
			' logs an error.
			If dicDecisaoEventoEquipes(oEvento.CodEvento).Count > 0 Then
				Throw New ApplicationException($"O evento {oEvento.CodEvento} é o evento corrente associado a equipe {dicDecisaoEventoEquipes(oEvento.CodEvento)(0).Nome}. O chamado {oChamado.CodChamado.ToString} não pode ser migrado!")
			End If

			Try
				Dim oEventoLocal As New BOEvento
				If oEventoLocal.Carrega(oEvento.CodEvento, _Trans, Nothing) = False Then
					oEvento.Salva(_Trans)
				End If
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") Then
					Continue For
				Else
					Throw
				End If
			End Try
		Next
	End Sub
	''' <summary>
	''' Observations are saved with no Carrega check. A duplicate is skipped only through the
	''' marker.
	''' </summary>
	Private Shared Sub DW_Salva_Observacoes(Optional ByVal _Trans As Object = Nothing)
		For Each oObservacao In lstObservacoes
			Try
				oObservacao.Salva(_Trans)
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") Then
					Continue For
				Else
					Throw
				End If
			End Try
		Next
	End Sub
	''' <summary>
	''' CodAnexo is cleared before Salva, so the row is written without its Producao code. It is
	''' restored afterwards because Prod_Salva removes this same object. Example: an attachment with
	''' code 57 is saved with CodAnexo = Nothing and then set back to 57 before Producao removal.
	''' </summary>
	Private Shared Sub DW_Salva_Anexos(Optional ByVal _Trans As Object = Nothing)
		For Each oAnexo In lstAnexos
			Dim CodAnexoOld As Integer = oAnexo.CodAnexo
			Try
				oAnexo.CodAnexo = Nothing
				oAnexo.Salva(_Trans)
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") = False Then
					Throw
				End If
			End Try
			oAnexo.CodAnexo = CodAnexoOld
		Next
	End Sub
	Private Shared Sub DW_Salva_ClassificacaoChamados(Optional ByVal _Trans As Object = Nothing)
		For Each oClassificacao In lstClassificacaoChamados
			Try
				oClassificacao.Salva(_Trans)
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") Then
					Continue For
				Else
					Throw
				End If
			End Try
		Next
	End Sub
	''' <summary>
	''' The call row is inserted first, with origin and destination already cleared by
	''' Prod_Carrega_Chamado. A duplicate marker leaves the existing row in place and lets DW_Salva
	''' continue.
	''' </summary>
	Private Shared Sub DW_Salva_Chamado(Optional ByVal _Trans As Object = Nothing)
		Try
			Dim oChamadoLocal As New BOChamado
			If oChamadoLocal.Carrega(oChamado.CodChamado, _Trans, Nothing) = False Then
				oChamado.Salva(_Trans)
			End If
		Catch ex As ApplicationException
			If ex.Message.Contains("WErroJaCadastradoM") Then
				Exit Try
			Else
				Throw
			End If
		End Try
	End Sub
	Private Shared Sub DW_Salva_Faturamento(Optional ByVal _Trans As Object = Nothing)
		For Each oFaturamento In lstFaturamento
			Try
				' This entity takes a BOOpcoes object instead of a bare transaction. The options
				' carry the transaction and name DataWarehouse explicitly.
				oFaturamento.Salva(New BOOpcoes With {.Trans = _Trans, .UseDB = eDatabases.DataWarehouse})
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") Then
					Continue For
				Else
					Throw
				End If
			End Try
		Next
	End Sub
	Private Shared Sub DW_Salva_RespostasQuestoesRecepcao(Optional ByVal _Trans As Object = Nothing)
		For Each o In lstRespostasQuestoesRecepcao
			Try
				' The object was loaded from Producao, so CurrentDB is switched before Salva
				' writes it to DataWarehouse. The terceirizada savers below do the same, and
				' Prod_Salva switches those objects back to Producao before removing them.
				o.CurrentDB = eDatabases.DataWarehouse
				o.Salva(_Trans)
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") Then
					Continue For
				Else
					Throw
				End If
			End Try
		Next
	End Sub
	Private Shared Sub DW_Salva_Terceirizadas(Optional ByVal _Trans As Object = Nothing)
		For Each oChTerceirizada In lstChTerceirizadas
			Try
				oChTerceirizada.CurrentDB = eDatabases.DataWarehouse
				oChTerceirizada.Salva(_Trans)
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") Then
					Continue For
				Else
					Throw
				End If
			End Try
		Next
	End Sub
	Private Shared Sub DW_Salva_AlertasTerceirizadas(Optional ByVal _Trans As Object = Nothing)
		For Each oAlerta In lstAlertaTerceirizada
			Try
				oAlerta.CurrentDB = eDatabases.DataWarehouse
				oAlerta.Salva(_Trans)
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") Then
					Continue For
				Else
					Throw
				End If
			End Try
		Next
	End Sub
	''' <summary>
	''' An alert's users and comments are saved right after the alert, filtered by CodAc from the
	''' lists loaded in one query. If the alert itself raises the marker, Continue For skips its
	''' users and comments as well. CodAc.Value throws for an alert without a code.
	''' </summary>
	Private Shared Sub DW_Salva_AlertasCerca(Optional ByVal _Trans As Object = Nothing)
		For Each oAlerta In lstAlertaCerca
			Try
				oAlerta.Salva(_Trans)
				DW_Salva_AlertasCercaUsuarios(lstAlertaCercaUsuarios.Where(Function(l) l.CodAc.Value = oAlerta.CodAc.Value).ToList, _Trans)
				DW_Salva_AlertasCercaComentarios(lstAlertaCercaComentarios.Where(Function(l) l.CodAc.Value = oAlerta.CodAc.Value).ToList, _Trans)
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") Then
					Continue For
				Else
					Throw
				End If
			End Try
		Next
	End Sub
	Private Shared Sub DW_Salva_AlertasCercaUsuarios(ByVal lACU As List(Of BOAlertaCercaUsuario), Optional ByVal _Trans As Object = Nothing)
		For Each oAlertaUsu In lACU
			Try
				' Every object written to DataWarehouse gets SaveAs = True, here or in the loader.
				' oChamado has it reset to False before its Producao save.
				oAlertaUsu.SaveAs = True
				oAlertaUsu.Salva(_Trans)
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") Then
					Continue For
				Else
					Throw
				End If
			End Try
		Next
	End Sub
	Private Shared Sub DW_Salva_AlertasCercaComentarios(ByVal lACC As List(Of BOAlertaCercaComentario), Optional ByVal _Trans As Object = Nothing)
		For Each oAlertaComent In lACC
			Try
				oAlertaComent.SaveAs = True
				oAlertaComent.Salva(_Trans)
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") Then
					Continue For
				Else
					Throw
				End If
			End Try
		Next
	End Sub
	Private Shared Sub DW_Salva_ChamadosGtLoc(Optional ByVal _Trans As Object = Nothing)
		For Each oItem In lstChamadosGtLoc
			Try
				oItem.SaveAs = True
				oItem.Salva(_Trans)
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") Then
					Continue For
				Else
					Throw
				End If
			End Try
		Next
	End Sub

	''' <summary>
	''' Writes everything in a fixed order, parents before children: the call, its records,
	''' patients, locals with team links, decisions with their children, observations, attachments,
	''' classifications, billing, reception answers, outsourced records and fence alerts. Patient,
	''' app and SOS data follow, then distance, and the reloaded call comes last. Any exception
	''' stops the sequence and leaves rollback to Executa.
	''' </summary>
	Private Shared Sub DW_Salva(ByVal bPodeTransporteSemDestino As Boolean, Optional ByVal _Trans As Object = Nothing)
		DW_Salva_Chamado(_Trans)
		' A second copy of the just-inserted call is loaded from the DataWarehouse transaction and
		' given the held-back origin and destination. The result of Carrega is not checked. This
		' copy is saved only at the end of the method.
		Dim oChamadoCorrente As New BOChamado
		oChamadoCorrente.Carrega(oChamado.CodChamado, _Trans, Nothing)
		oChamadoCorrente.CodOrigem = CodOrigem
		oChamadoCorrente.CodDestino = CodDestino
		DW_Salva_Ligacoes(_Trans)
		DW_Salva_Pacientes(_Trans)
		DW_Salva_Locais(bPodeTransporteSemDestino, _Trans)
		DW_Salva_Decisoes(_Trans)
		DW_Salva_Observacoes(_Trans)
		DW_Salva_Anexos(_Trans)
		DW_Salva_ClassificacaoChamados(_Trans)
		DW_Salva_Faturamento(_Trans)
		DW_Salva_RespostasQuestoesRecepcao(_Trans)
		DW_Salva_Terceirizadas(_Trans)
		DW_Salva_AlertasTerceirizadas(_Trans)
		DW_Salva_AlertasCerca(_Trans)
		' Filled only for calls with patients, so they may be empty.
		If lstAvaliacoes IsNot Nothing AndAlso lstAvaliacoes.Count > 0 Then DW_Salva_Avaliacoes(_Trans)
		If lstAvaliacoesItens IsNot Nothing AndAlso lstAvaliacoesItens.Count > 0 Then DW_Salva_AvaliacoesItens(_Trans)
		If lstTermosPacientes IsNot Nothing AndAlso lstTermosPacientes.Count > 0 Then DW_Salva_TermosPacientes(_Trans)
		If lstTermosAssinaturas IsNot Nothing AndAlso lstTermosAssinaturas.Count > 0 Then DW_Salva_TermosAssinaturas(_Trans)
		If lstImpressoesBoletins IsNot Nothing AndAlso lstImpressoesBoletins.Count > 0 Then DW_Salva_ImpressoesBoletins(_Trans)
		' Volunteer snapshots are saved directly, with no existence check or marker handling. Any
		' exception from them aborts the migration.
		If lstInfoVoluntarios IsNot Nothing AndAlso lstInfoVoluntarios.Count > 0 Then lstInfoVoluntarios.ForEach(Sub(l) l.Salva(_Trans))
		If lstChamadosGtLoc IsNot Nothing AndAlso lstChamadosGtLoc.Count > 0 Then DW_Salva_ChamadosGtLoc(_Trans)
		' The app and SOS helpers each check their own lists for Nothing and emptiness before
		' saving.
		DW_SalvaApp192(_Trans)
		DW_SalvaSOSUnimed(_Trans)

		DW_SalvaDistancia(_Trans)

		' Saving the reloaded copy writes the origin and destination as an update after every
		' related record is already in DataWarehouse.
		oChamadoCorrente.Salva(_Trans)
		' Refreshes the call's transport information, filtered by CodChamado, once the migration
		' writes are done.
		BOTransporteInformacao.AtualizaInformacoes(
			New BOTransporteInformacao.FiltroPesquisa() With {.CodChamado = oChamadoCorrente.CodChamado}, eDatabases.Producao, _Trans)
	End Sub

	''' <summary>
	''' Runs only when a distance row was loaded. Tstamp is cleared for the DataWarehouse save and
	''' put back afterwards, so Prod_Salva removes the object with its original value.
	''' </summary>
	Private Shared Sub DW_SalvaDistancia(ByVal _Trans As Object)
		Try
			If oChamadoDistancia.CodChamado IsNot Nothing Then
				Dim oldTStamp As Integer = oChamadoDistancia.Tstamp
				oChamadoDistancia.Tstamp = Nothing
				oChamadoDistancia.Salva(_Trans)
				oChamadoDistancia.Tstamp = oldTStamp
			End If
		Catch ex As ApplicationException
			If ex.Message.Contains("WErroJaCadastradoM") Then
			Else
				Throw
			End If
		End Try
	End Sub
	''' <summary>
	''' The evaluation, item, term and bulletin savers follow the same check-then-insert pattern.
	''' SaveAs is set only on objects that Carrega did not find, right before inserting them.
	''' </summary>
	Private Shared Sub DW_Salva_Avaliacoes(Optional ByVal _Trans As Object = Nothing)
		For Each oAvaliacao In lstAvaliacoes
			Try
				Dim oAvaliacaoCorrente As New BOAvaliacao
				If oAvaliacaoCorrente.Carrega(oAvaliacao.CodAvaliacao, _Trans) = False Then
					oAvaliacao.SaveAs = True
					oAvaliacao.Salva(_Trans)
				End If
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") Then
					Continue For
				Else
					Throw
				End If
			End Try
		Next
	End Sub
	Private Shared Sub DW_Salva_AvaliacoesItens(Optional ByVal _Trans As Object = Nothing)
		For Each oAvaliacaoItem In lstAvaliacoesItens
			Try
				Dim oAvaliacaoItemCorrente As New BOAvaliacaoItem
				If oAvaliacaoItemCorrente.Carrega(oAvaliacaoItem.CodAvaliacaoItem, _Trans) = False Then
					oAvaliacaoItem.SaveAs = True
					oAvaliacaoItem.Salva(_Trans)
				End If
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") Then
					Continue For
				Else
					Throw
				End If
			End Try
		Next
	End Sub
	Private Shared Sub DW_Salva_TermosPacientes(Optional ByVal _Trans As Object = Nothing)
		For Each oTermoPaciente In lstTermosPacientes
			Try
				Dim oTermoPacienteCorrente As New BOTermoPaciente
				If oTermoPacienteCorrente.Carrega(oTermoPaciente.CodTermoPaciente, _Trans) = False Then
					oTermoPaciente.SaveAs = True
					oTermoPaciente.Salva(_Trans)
				End If
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") Then
					Continue For
				Else
					Throw
				End If
			End Try
		Next
	End Sub

	Private Shared Sub DW_Salva_TermosAssinaturas(Optional ByVal _Trans As Object = Nothing)
		For Each oTermo In lstTermosAssinaturas
			Try
				Dim oTermoCorrente As New BOTermoAssinatura
				If oTermoCorrente.Carrega(oTermo.CodTermoAssinatura, _Trans) = False Then
					oTermo.SaveAs = True
					oTermo.Salva(_Trans)
				End If
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") Then
					Continue For
				Else
					Throw
				End If
			End Try
		Next
	End Sub

	Private Shared Sub DW_Salva_ImpressoesBoletins(Optional ByVal _Trans As Object = Nothing)
		For Each oImpressaoBoletim In lstImpressoesBoletins
			Try
				Dim oImpressaoBoletimCorrente As New BOImpressaoBoletim
				If oImpressaoBoletimCorrente.Carrega(oImpressaoBoletim.CodImpressaoBoletim, _Trans) = False Then
					oImpressaoBoletim.SaveAs = True
					oImpressaoBoletim.Salva(_Trans)
				End If
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") Then
					Continue For
				Else
					Throw
				End If
			End Try
		Next
	End Sub

	''' <summary>
	''' Runs the four app savers in a fixed order: completed calls, completed conversations, app
	''' calls, then conversation messages. Each runs only when its list is non-empty.
	''' </summary>
	Private Shared Sub DW_SalvaApp192(ByVal Trans As Object)
		If lstAppLigacoesCompletadas IsNot Nothing AndAlso lstAppLigacoesCompletadas.Count > 0 _
			Then DW_Salva_APPLigacoesCompletadas(Trans)

		If lstAppConversasCompletadas IsNot Nothing AndAlso lstAppConversasCompletadas.Count > 0 _
			Then DW_Salva_APPConversasCompletadas(Trans)

		If lstAppChamados IsNot Nothing AndAlso lstAppChamados.Count > 0 Then DW_Salva_AppChamados(Trans)
		If lstConversasMensagens IsNot Nothing AndAlso lstConversasMensagens.Count > 0 Then DW_Salva_ConversasMensagens(Trans)
	End Sub

	Private Shared Sub DW_Salva_APPConversasCompletadas(_Trans As Object)
		For Each oAppConversaCompletada In lstAppConversasCompletadas
			Try
				Dim oAppConversaCompletadaLocal = New BOAPPConversaCompletada
				If oAppConversaCompletadaLocal.Carrega(oAppConversaCompletada.CodAPPConversaCompletada, _Trans) = False Then
					oAppConversaCompletada.CurrentDB = eDatabases.DataWarehouse
					' The completed-call app entities are written with Insere rather than Salva,
					' after CurrentDB is pointed at DataWarehouse.
					oAppConversaCompletada.Insere(_Trans)
				End If
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") Then
					Continue For
				Else
					Throw
				End If
			End Try
		Next
	End Sub

	Private Shared Sub DW_Salva_APPLigacoesCompletadas(_Trans As Object)
		For Each oAppLigacaoCompletada In lstAppLigacoesCompletadas
			Try
				Dim oAppLigacaoCompletadaLocal = New BOAPPLigacaoCompletada
				If oAppLigacaoCompletadaLocal.Carrega(oAppLigacaoCompletada.CodAPPLigacaoCompletada, _Trans) = False Then
					oAppLigacaoCompletada.CurrentDB = eDatabases.DataWarehouse
					oAppLigacaoCompletada.Insere(_Trans)
				End If
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") Then
					Continue For
				Else
					Throw
				End If
			End Try
		Next
	End Sub

	Private Shared Sub DW_Salva_ConversasMensagens(_Trans As Object)
		For Each oConversaMensagem In lstConversasMensagens
			Try
				Dim oConversaMensagemLocal = New BOConversaMensagem
				If oConversaMensagemLocal.Carrega(oConversaMensagem.CodConversaMensagem, _Trans) = False Then
					oConversaMensagem.SaveAs = True
					oConversaMensagem.CurrentDB = eDatabases.DataWarehouse
					oConversaMensagem.Salva(_Trans, False)
				End If
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") Then
					Continue For
				Else
					Throw
				End If
			End Try
		Next
	End Sub
	Private Shared Sub DW_Salva_AppChamados(_Trans As Object)
		For Each oAppChamado In lstAppChamados
			Try
				Dim oAppChamadoLocal = New BOAPPChamado
				If oAppChamadoLocal.Carrega(oAppChamado.CodAppChamado, _Trans) = False Then
					oAppChamado.CurrentDB = eDatabases.DataWarehouse
					oAppChamado.Salva(_Trans)
				End If
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") Then
					Continue For
				Else
					Throw
				End If
			End Try
		Next
	End Sub

	''' <summary>
	''' Does nothing unless the SOS module is installed, which matches the loader that fills these
	''' lists only in that case. Answers are saved before their items because the item saver looks
	''' answers up in DataWarehouse.
	''' </summary>
	Private Shared Sub DW_SalvaSOSUnimed(ByVal Trans As Object)
		If BOSOSDaldaren.ModuloSOSInstalado Then

			If lstSOSLigacoesCompletadas IsNot Nothing AndAlso lstSOSLigacoesCompletadas.Count > 0 _
				Then DW_Salva_SOSLigacoesCompletadas(Trans)

			If lstSOSChamados IsNot Nothing AndAlso lstSOSChamados.Count > 0 _
				Then DW_Salva_SOSChamados(Trans)

			If lstSOSSatisfacaoRespostas IsNot Nothing AndAlso lstSOSSatisfacaoRespostas.Count > 0 _
				Then DW_Salva_SOSSatisfacaoRespostas(Trans)

			If lstSOSSatisfacaoRespostasItens IsNot Nothing AndAlso lstSOSSatisfacaoRespostasItens.Count > 0 _
				Then DW_Salva_SOSSatisfacaoRespostasItens(Trans)

		End If
	End Sub

	Private Shared Sub DW_Salva_SOSLigacoesCompletadas(_Trans As Object)
		For Each oSOSLigacaoCompletada In lstSOSLigacoesCompletadas
			Try
				Dim oSOSLigacaoCompletadaLocal = New BOSOSLigacaoCompletada
				If oSOSLigacaoCompletadaLocal.Carrega(oSOSLigacaoCompletada.CodSosLigacaoCompletada, _Trans) = False Then
					oSOSLigacaoCompletada.Insere(_Trans)
				End If
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") Then
					Continue For
				Else
					Throw
				End If
			End Try
		Next
	End Sub

	Private Shared Sub DW_Salva_SOSChamados(_Trans As Object)
		For Each oSOSChamado In lstSOSChamados
			Try
				Dim oSOSChamadoLocal = New BOSOSChamado
				If oSOSChamadoLocal.Carrega(oSOSChamado.CodSosChamado, _Trans) = False Then
					oSOSChamado.CurrentDB = eDatabases.DataWarehouse
					oSOSChamado.Salva(_Trans)
				End If
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") Then
					Continue For
				Else
					Throw
				End If
			End Try
		Next
	End Sub

	''' <summary>
	''' Existence is checked by the answer's CodChamado through CarregaAK1, not by its code. The
	''' Producao code is cleared so the warehouse row is saved without it. Finally restores the code
	''' on success, duplicate or failure, because the item saver matches items to answers by that
	''' Producao code and Prod_Salva removes this same object.
	''' </summary>
	Private Shared Sub DW_Salva_SOSSatisfacaoRespostas(_Trans As Object)
		For Each oSOSSatisfacaoResposta In lstSOSSatisfacaoRespostas
			Dim CodSatisfacaoRespostaOld As Integer = oSOSSatisfacaoResposta.CodSatisfacaoResposta
			Try
				Dim oSOSSatisfacaoRespostaLocal As New BOSOSSatisfacaoResposta
				'dá erro pois os códigos não batem!
				If oSOSSatisfacaoRespostaLocal.CarregaAK1(oSOSSatisfacaoResposta.CodChamado, _Trans) = False Then
					oSOSSatisfacaoResposta.CurrentDB = eDatabases.DataWarehouse
					oSOSSatisfacaoResposta.CodSatisfacaoResposta = Nothing
					oSOSSatisfacaoResposta.Salva(_Trans)
				End If
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") Then
					Continue For
				Else
					Throw
				End If
			Finally
				oSOSSatisfacaoResposta.CodSatisfacaoResposta = CodSatisfacaoRespostaOld
			End Try
		Next
	End Sub
	''' <summary>
	''' Items are re-linked to the warehouse answer. The item's Producao answer code is mapped to a
	''' call code through lstSOSSatisfacaoRespostas, the warehouse answer is found by that call
	''' code, and the item is looked up by question plus warehouse answer code. Example: an item
	''' under answer 10, which belongs to call 500, whose warehouse answer has code 73, is saved
	''' with CodSatisfacaoResposta = 73 and no item code. Both values are then restored to their
	''' Producao values in Finally.
	''' </summary>
	Private Shared Sub DW_Salva_SOSSatisfacaoRespostasItens(_Trans As Object)
		For Each oSOSSatisfacaoRespostaItem In lstSOSSatisfacaoRespostasItens
			Dim CodSOSSatisfacaoRespostaItemOld As Integer = oSOSSatisfacaoRespostaItem.CodSatisfacaoRespostaItem
			Dim CodSatisfacaoRespostaOld As Integer = oSOSSatisfacaoRespostaItem.CodSatisfacaoResposta
			Try
				' If no loaded answer has this code, FirstOrDefault yields 0 and the warehouse
				' lookup below runs with call code 0.
				Dim CodChamadoResposta = lstSOSSatisfacaoRespostas.Where(Function(x) x.CodSatisfacaoResposta = oSOSSatisfacaoRespostaItem.CodSatisfacaoResposta).Select(Function(x) x.CodChamado.Value).FirstOrDefault
				Dim oSOSSatisfacaoRespostaLocal As New BOSOSSatisfacaoResposta

				'dá erro pois os códigos não batem!
				If oSOSSatisfacaoRespostaLocal.CarregaAK1(CodChamadoResposta, _Trans) = False Then
					' Thrown inside the Try, but its text lacks the WErroJaCadastradoM marker, so
					' the catch rethrows it and Executa rolls back.
					Throw New ApplicationException($"Não foi possível migar o item resposta pois a resposta não encontrada para o chamado {oChamado.CodChamado}")
				End If

				Dim oSOSSatisfacaoRespostaItemLocal As New BOSOSSatisfacaoRespostaItem
				'dá erro pois os códigos não batem!
				If oSOSSatisfacaoRespostaItemLocal.CarregaAK1(oSOSSatisfacaoRespostaItem.CodSatisfacaoQuestao, oSOSSatisfacaoRespostaLocal.CodSatisfacaoResposta, _Trans) = False Then
					oSOSSatisfacaoRespostaItem.CurrentDB = eDatabases.DataWarehouse

					oSOSSatisfacaoRespostaItem.CodSatisfacaoRespostaItem = Nothing
					oSOSSatisfacaoRespostaItem.CodSatisfacaoResposta = oSOSSatisfacaoRespostaLocal.CodSatisfacaoResposta

					oSOSSatisfacaoRespostaItem.Salva(_Trans)
				End If
			Catch ex As ApplicationException
				If ex.Message.Contains("WErroJaCadastradoM") Then
					Continue For
				Else
					Throw
				End If
			Finally
				oSOSSatisfacaoRespostaItem.CodSatisfacaoRespostaItem = CodSOSSatisfacaoRespostaItemOld
				oSOSSatisfacaoRespostaItem.CodSatisfacaoResposta = CodSatisfacaoRespostaOld
			End Try
		Next
	End Sub


	''' <summary>
	''' Loads the call from Producao without a transaction and throws if it is not found. SaveAs is
	''' set for the DataWarehouse insert, and Prod_Salva turns it off again. Origin and destination
	''' move into the shared fields and are cleared on the call, so DW_Salva_Chamado inserts the row
	''' without them.
	''' </summary>
	Private Shared Sub Prod_Carrega_Chamado(ByVal nCodChamado As Integer)
		oChamado = New BOChamado
		If oChamado.Carrega(nCodChamado, Nothing, Nothing) = False Then Throw New ApplicationException($"Não foi possível carregar o chamado {nCodChamado}")
		oChamado.SaveAs = True
		CodOrigem = oChamado.CodOrigem
		CodDestino = oChamado.CodDestino
		oChamado.CodOrigem = Nothing
		oChamado.CodDestino = Nothing
	End Sub
	''' <summary>
	''' Fills every shared list and dictionary for oChamado by reading Producao without a
	''' transaction, so it must run after Prod_Carrega_Chamado. The dictionaries are cleared first
	''' because they are Shared and would otherwise keep the previous call's entries.
	''' </summary>
	Private Shared Sub Prod_Carrega_DemaisDados()
		Dim oFiltroLocal As New FiltroLocal
		Dim oFiltroLocalEquipe As New FiltroLocalEquipe
		Dim oFiltroDecisao As New FiltroDecisao
		Dim oFiltroPaciente As New FiltroPaciente
		Dim oFiltroObservacao As New FiltroObservacao
		Dim oFiltroClassificacaoChamado As New FiltroClassificacaoChamado
		Dim oFiltroEvento As New FiltroEvento
		Dim oFiltroLigacao As New FiltroLigacao
		Dim oFiltroEquipe As New FiltroEquipe
		Dim oFiltroHospital As New FiltroHospital
		Dim oFiltroBase As New FiltroBase
		Dim oFiltroVeiculo As New FiltroVeiculo
		Dim oFiltroAnexo As New FiltroAnexo
		Dim oFiltroFaturamento As New FiltroFaturamento
		Dim oFiltroRespostasQuestoesRecepcao As New FiltroRespostasQuestoesRecepcao
		Dim oFiltroChamadoGtLoc As New FiltroChamadoGtLoc

		dicLocaisEquipes.Clear()
		dicDecisaoCondutas.Clear()
		dicDecisaoInfoEquipes.Clear()
		dicDecisaoInfoEquipeEquipamentos.Clear()
		dicDecisaoEventos.Clear()
		dicDecisaoEventoEquipes.Clear()

		oFiltroLigacao.CodChamado = oChamado.CodChamado
		lstLigacoes = DBLigacao.CarregaArray(oFiltroLigacao, 0, Nothing, eDatabases.Producao).ToList
		lstLigacoes.ForEach(Sub(l) l.SaveAs = True)

		oFiltroPaciente.CodChamado = oChamado.CodChamado
		lstPacientes = DBPaciente.CarregaArray(oFiltroPaciente, 0, Nothing, eDatabases.Producao).ToList
		lstPacientes.ForEach(Sub(l) l.SaveAs = True)
		' Prescriptions are loaded only so that Prod_Salva can remove them.
		lstPrescricoesNovas = BOPrescricoesNovas.CarregaArray(New FiltroPrescricaoNova With {.CodChamado = oChamado.CodChamado}, 0, Nothing, eDatabases.Producao).ToList

		' These lists are rebuilt for every call and filled only when the call has patients.
		' DW_Salva and Prod_Salva check each of them for Nothing and for emptiness.
		lstAvaliacoes = New List(Of BOAvaliacao)
		lstAvaliacoesItens = New List(Of BOAvaliacaoItem)
		lstAvaliacoesNovas = New List(Of BOAvaliacaoNova)
		lstTermosPacientes = New List(Of BOTermoPaciente)
		lstTermosAssinaturas = New List(Of BOTermoAssinatura)
		lstImpressoesBoletins = New List(Of BOImpressaoBoletim)
		lstVoluntarios = New List(Of BOPCRPacienteVoluntario)
		lstInfoVoluntarios = New List(Of BOPCRInfoVoluntario)
		' For each patient, this block collects evaluations, evaluation items, new evaluations,
		' terms, signatures, the print bulletin and volunteers.
		If lstPacientes IsNot Nothing AndAlso lstPacientes.Count > 0 Then

			lstPacientes.ForEach(Sub(x)

									 Dim oFiltroAvaliacao As New FiltroAvaliacao With {
										 .CodPaciente = x.CodPaciente
									 }
									 Dim lstAvaliacao = DBAvaliacao.CarregaArray(oFiltroAvaliacao, 0, Nothing, eDatabases.Producao).ToList
									 If lstAvaliacao IsNot Nothing AndAlso lstAvaliacao.Count > 0 Then
										 lstAvaliacao.ForEach(Sub(y)
																  ' An evaluation is added only when none with the
																  ' same code and patient is already present. The item
																  ' and signature lists below dedupe by code alone.
																  If lstAvaliacoes.Exists(Function(k) k.CodAvaliacao = y.CodAvaliacao AndAlso k.CodPaciente = x.CodPaciente) = False Then
																	  lstAvaliacoes.Add(y)
																  End If
															  End Sub)
									 End If

									 Dim oFiltroAvaliacaoItem As New FiltroAvaliacaoItem With {.CodPaciente = x.CodPaciente}
									 Dim lstAvaliacaoItem = BOAvaliacaoItem.CarregaArray(oFiltroAvaliacaoItem, 0, Nothing, eDatabases.Producao).ToList
									 lstAvaliacaoItem.ForEach(Sub(y)
																  If lstAvaliacoesItens.Exists(Function(k) k.CodAvaliacaoItem = y.CodAvaliacaoItem) = False Then
																	  lstAvaliacoesItens.Add(y)
																  End If
															  End Sub)

									 Dim oFiltroAvaliacaoNova As New FiltroAvaliacaoNova With {
										 .CodPaciente = x.CodPaciente
									 }
									 Dim lstAvaliacaoNova = DBAvaliacaoNova.CarregaArray(oFiltroAvaliacaoNova, 0, Nothing, eDatabases.Producao).ToList
									 If lstAvaliacaoNova IsNot Nothing AndAlso lstAvaliacaoNova.Count > 0 Then
										 lstAvaliacaoNova.ForEach(Sub(z)
																	  If lstAvaliacoesNovas.Exists(Function(k) k.CodAvaliacaoNova = z.CodAvaliacaoNova AndAlso k.CodPaciente = x.CodPaciente) = False Then
																		  lstAvaliacoesNovas.Add(z)
																	  End If
																  End Sub)
									 End If

									 Dim oFiltroTermoPaciente As New FiltroTermoPaciente With {
										 .CodPaciente = x.CodPaciente
									 }
									 Dim lstTermoPaciente = DBTermoPaciente.CarregaArray(oFiltroTermoPaciente, 0, Nothing, eDatabases.Producao).ToList
									 If lstTermoPaciente IsNot Nothing AndAlso lstTermoPaciente.Count > 0 Then
										 lstTermoPaciente.ForEach(Sub(z)
																	  If lstTermosPacientes.Exists(Function(k) k.CodTermoPaciente = z.CodTermoPaciente AndAlso k.CodPaciente = x.CodPaciente) = False Then
																		  lstTermosPacientes.Add(z)
																	  End If
																  End Sub)
									 End If

									 Dim oFiltroTermoAssinatura As New FiltroTermoAssinatura With {
										 .CodPaciente = x.CodPaciente
									 }
									 Dim lstTermoAssinatura = BOTermoAssinatura.CarregaArray(oFiltroTermoAssinatura, 0, Nothing, eDatabases.Producao).ToList
									 lstTermoAssinatura.ForEach(Sub(z)
																	If lstTermosAssinaturas.Exists(Function(k) k.CodTermoAssinatura = z.CodTermoAssinatura) = False Then
																		lstTermosAssinaturas.Add(z)
																	End If
																End Sub)

									 Dim oImpressaoBoletim As New BOImpressaoBoletim
									 ' A patient has at most one bulletin here, found by
									 ' CarregaAK1 on the patient code. It is added only when that
									 ' lookup succeeds.
									 If oImpressaoBoletim.CarregaAK1(x.CodPaciente, Nothing) Then
										 lstImpressoesBoletins.Add(oImpressaoBoletim)
									 End If

									 Dim oFiltroPCRPacienteVoluntario As New EVTADOR.PCR.FiltroPCRPacienteVoluntario() With {.CodPaciente = x.CodPaciente}
									 Dim lstPacienteVoluntario = EVTADOR.PCR.DBPCRPacienteVoluntario.CarregaList(oFiltroPCRPacienteVoluntario, 0, Nothing)
									 ' Every patient-volunteer link is kept so Prod_Salva can
									 ' remove it. A BOPCRInfoVoluntario snapshot is built only
									 ' when the volunteer itself loads. It combines the
									 ' volunteer's contact and council data with the link's time
									 ' and situation. A link whose volunteer does not load is
									 ' still removed but gets no snapshot.
									 lstPacienteVoluntario.ForEach(Sub(z)
																	   lstVoluntarios.Add(z)
																	   Dim oVoluntario As New EVTADOR.PCR.BOPCRVoluntario
																	   If oVoluntario.Carrega(z.CodPCRVoluntario, Nothing) Then
																		   Dim oInfoVoluntario As New BOPCRInfoVoluntario With {
																			   .CelularDDD = oVoluntario.CelularDDD,
																			   .CelularNumero = oVoluntario.CelularNumero,
																			   .CodPaciente = z.CodPaciente,
																			   .CodPCRVoluntario = z.CodPCRVoluntario,
																			   .Conselho = oVoluntario.Conselho,
																			   .Datahora = z.Datahora,
																			   .Email = oVoluntario.Email,
																			   .Nome = oVoluntario.Nome,
																			   .NumeroConselho = oVoluntario.NumeroConselho,
																			   .Situacao = z.Situacao
																		   }
																		   lstInfoVoluntarios.Add(oInfoVoluntario)
																	   End If
																   End Sub)
								 End Sub)
			If lstAvaliacoes IsNot Nothing AndAlso lstAvaliacoes.Count > 0 Then
				' The item list is rebuilt from scratch. The per-patient items collected above are
				' replaced by the items loaded for each evaluation code, deduped by item and
				' evaluation.
				lstAvaliacoesItens = New List(Of BOAvaliacaoItem)
				lstAvaliacoes.ForEach(Sub(x)
										  Dim lstAvaliacoesItensLoc As List(Of BOAvaliacaoItem) = DBAvaliacaoItem.CarregaArray(New FiltroAvaliacaoItem With {.CodAvaliacao = x.CodAvaliacao}, 0, Nothing, eDatabases.Producao).ToList
										  If lstAvaliacoesItensLoc IsNot Nothing AndAlso lstAvaliacoesItensLoc.Count > 0 Then
											  lstAvaliacoesItensLoc.ForEach(Sub(z)
																				If lstAvaliacoesItens.Exists(Function(k) k.CodAvaliacaoItem = z.CodAvaliacaoItem AndAlso k.CodAvaliacao = x.CodAvaliacao) = False Then
																					lstAvaliacoesItens.Add(z)
																				End If
																			End Sub)
										  End If

									  End Sub)
			End If
		End If

		' App records are loaded for every call, whatever modules are installed.
		lstConversasMensagens = BOConversaMensagem.CarregaArray(New FiltroConversaMensagem With {.CodChamado = oChamado.CodChamado}, 0, True, Nothing, eDatabases.Producao).ToList
		lstAppConversasCompletadas = BOAPPConversaCompletada.CarregaArray(New FiltroAppConversaCompletada With {.CodChamado = oChamado.CodChamado}, 0, Nothing).ToList
		lstAppLigacoesCompletadas = BOAPPLigacaoCompletada.CarregaArray(New FiltroAppLigacaoCompletada With {.CodChamado = oChamado.CodChamado}, 0, Nothing).ToList
		lstAppChamados = BOAPPChamado.CarregaArray(New FiltroAPPChamado With {.CodChamado = oChamado.CodChamado}, 0, eDatabases.Producao, Nothing).ToList

		If BOSOSDaldaren.ModuloSOSInstalado Then
			lstSOSLigacoesCompletadas = BOSOSLigacaoCompletada.CarregaArray(New FiltroSOSLigacaoCompletada With {.CodChamado = oChamado.CodChamado}, 0, eDatabases.Producao, Nothing).ToList
			lstSOSChamados = BOSOSChamado.CarregaArray(New FiltroSOSChamado With {.CodChamado = oChamado.CodChamado}, 0, eDatabases.Producao, Nothing).ToList
			lstSOSSatisfacaoRespostas = BOSOSSatisfacaoResposta.CarregaArray(New FiltroSOSSatisfacaoResposta With {.CodChamado = oChamado.CodChamado}, 0, eDatabases.Producao, Nothing).ToList
			lstSOSSatisfacaoRespostasItens = BOSOSSatisfacaoRespostaItem.CarregaArray(New FiltroSOSSatisfacaoRespostaItem With {.CodChamado = oChamado.CodChamado}, 0, eDatabases.Producao, Nothing).ToList
		End If
		' The distance row is reloaded only when its table exists in Producao. Otherwise
		' oChamadoDistancia is left as it is.
		If BOChamadoDistancia.TabelaExiste(eDatabases.Producao) Then
			oChamadoDistancia = New BOChamadoDistancia
			oChamadoDistancia.Carrega(oChamado.CodChamado, Nothing)
		End If

		oFiltroLocal.CodChamado = oChamado.CodChamado
		lstLocais = DBLocal.CarregaArray(oFiltroLocal, 0, Nothing, eDatabases.Producao).ToList
		lstLocais.ForEach(Sub(l) l.SaveAs = True)
		' Each local gets a team-link entry, and the links are flagged for the DataWarehouse save.
		For Each oLocal In lstLocais
			oFiltroLocalEquipe.CodLocal = oLocal.CodLocal
			Dim lstLocalEquipe As List(Of BOLocalEquipe) = DBLocalEquipe.CarregaArray(oFiltroLocalEquipe, 0, Nothing).ToList
			lstLocalEquipe.ForEach(Sub(l) l.SaveAs = True)
			dicLocaisEquipes.Add(oLocal.CodLocal, lstLocalEquipe)
		Next

		oFiltroDecisao.CodChamado = oChamado.CodChamado
		lstDecisoes = DBDecisao.CarregaArray(oFiltroDecisao, 0, Nothing, eDatabases.Producao).ToList
		lstDecisoes.ForEach(Sub(l) l.SaveAs = True)

		oFiltroChamadoGtLoc.CodChamado = oChamado.CodChamado
		lstChamadosGtLoc = BOChamadoGtLoc.CarregaList(oFiltroChamadoGtLoc, 0, Nothing, eDatabases.Producao)
		lstChamadosGtLoc.ForEach(Sub(l) l.SaveAs = True)

		' For each decision, this loop fills conducts, team info, team equipment and events. It
		' also loads the teams of each event into dicDecisaoEventoEquipes for the current-event
		' check.
		For Each oDecisao In lstDecisoes
			Dim oFiltroDecisaoConduta As New FiltroDecisaoConduta With {.CodDecisao = oDecisao.CodDecisao}
			Dim lstDecisaoConduta As List(Of BODecisaoConduta) = BODecisaoConduta.CarregaArray(oFiltroDecisaoConduta, 0, Nothing).ToList
			dicDecisaoCondutas.Add(oDecisao.CodDecisao, lstDecisaoConduta)

			Dim lstInfoEquipe As List(Of BOInfoEquipe) = DBInfoEquipe.CarregaArray(New FiltroInfoEquipe With {.CodDecisao = oDecisao.CodDecisao}, 0, Nothing, eDatabases.Producao).ToList
			lstInfoEquipe.ForEach(Sub(l) l.SaveAs = True)
			dicDecisaoInfoEquipes.Add(oDecisao.CodDecisao, lstInfoEquipe)

			Dim oFiltroInfoEquipeEquipamento As New FiltroInfoEquipeEquipamento
			oFiltroInfoEquipeEquipamento.CodDecisao = oDecisao.CodDecisao
			oFiltroInfoEquipeEquipamento.CodDecisao = oDecisao.CodDecisao
			Dim lstInfoEquipeEquipamento As List(Of BOInfoEquipeEquipamento) = DBInfoEquipeEquipamento.CarregaArray(oFiltroInfoEquipeEquipamento, 0, Nothing, eDatabases.Producao).ToList
			lstInfoEquipeEquipamento.ForEach(Sub(l) l.SaveAs = True)
			dicDecisaoInfoEquipeEquipamentos.Add(oDecisao.CodDecisao, lstInfoEquipeEquipamento)

			oFiltroEvento.CodDecisao = oDecisao.CodDecisao
			Dim lstEvento As List(Of BOEvento) = DBEvento.CarregaArray(oFiltroEvento, 0, Nothing, eDatabases.Producao).ToList
			lstEvento.ForEach(Sub(l) l.SaveAs = True)
			dicDecisaoEventos.Add(oDecisao.CodDecisao, lstEvento)

			For Each oEvento In lstEvento
				Dim lstEquipe As List(Of BOEquipe) = DBEquipe.CarregaArray(New FiltroEquipe With {.CodEvento = oEvento.CodEvento}, 0, Nothing).ToList
				dicDecisaoEventoEquipes.Add(oEvento.CodEvento, lstEquipe)
			Next
		Next

		oFiltroObservacao.CodChamado = oChamado.CodChamado
		lstObservacoes = DBObservacao.CarregaArray(oFiltroObservacao, 0, Nothing, eDatabases.Producao).ToList
		lstObservacoes.ForEach(Sub(l) l.SaveAs = True)

		oFiltroAnexo.CodChamado = oChamado.CodChamado
		lstAnexos = DBAnexo.CarregaArray(oFiltroAnexo, 0, Nothing, eDatabases.Producao, "").ToList
		lstAnexos.ForEach(Sub(l) l.CurrentDB = eDatabases.Producao)

		oFiltroClassificacaoChamado.CodChamado = oChamado.CodChamado
		lstClassificacaoChamados = DBClassificacaoChamado.CarregaArray(oFiltroClassificacaoChamado, 0, Nothing, eDatabases.Producao).ToList
		lstClassificacaoChamados.ForEach(Sub(l) l.SaveAs = True)

		oFiltroFaturamento.CodChamado = oChamado.CodChamado
		' Billing is read with default BOOpcoes, and its saver later passes the transaction and
		' target database in the options.
		lstFaturamento = DBFaturamento.CarregaArray(oFiltroFaturamento, New BOOpcoes, 0).ToList
		lstFaturamento.ForEach(Sub(l) l.SaveAs = True)

		oFiltroRespostasQuestoesRecepcao.CodChamado = oChamado.CodChamado
		lstRespostasQuestoesRecepcao = BORespostasQuestoesRecepcao.CarregaArray(oFiltroRespostasQuestoesRecepcao, 0, Nothing).ToList
		lstRespostasQuestoesRecepcao.ForEach(Sub(x) x.SaveAs = True)

		lstChTerceirizadas = BOChamadoTerceirizada.CarregaArray(New FiltroChamadoTerceirizada With {.CodChamado = oChamado.CodChamado}, 0, eDatabases.Producao, Nothing).ToList
		lstAlertaTerceirizada = BOAlertaTerceirizada.CarregaArray(New FiltroAlertaTerceirizada With {.CodChamado = oChamado.CodChamado}, 0, eDatabases.Producao, Nothing).ToList
		' Fence alerts are gathered from the call, each decision, each event of each decision and
		' each local. AlertasNaoRepetidos drops any alert whose CodAc is already collected.
		' Example: alert 9 found through the call and again through a decision is added only once.
		Dim oFiltroAlertaCerca As New FiltroAlertaCerca
		oFiltroAlertaCerca.CodChamado = oChamado.CodChamado
		lstAlertaCerca = BOAlertaCerca.CarregaArray(oFiltroAlertaCerca, 0, Nothing).ToList

		For Each oDecisao In lstDecisoes
			oFiltroAlertaCerca = New FiltroAlertaCerca
			oFiltroAlertaCerca.CodDecisao = oDecisao.CodDecisao
			lstAlertaCerca.AddRange(AlertasNaoRepetidos(oFiltroAlertaCerca))
			For Each oEvento In dicDecisaoEventos(oDecisao.CodDecisao)
				oFiltroAlertaCerca = New FiltroAlertaCerca
				oFiltroAlertaCerca.CodEvento = oEvento.CodEvento
				lstAlertaCerca.AddRange(AlertasNaoRepetidos(oFiltroAlertaCerca))
			Next
		Next
		For Each oLocal In lstLocais
			oFiltroAlertaCerca = New FiltroAlertaCerca
			oFiltroAlertaCerca.CodLocal = oLocal.CodLocal
			lstAlertaCerca.AddRange(AlertasNaoRepetidos(oFiltroAlertaCerca))
		Next
		lstAlertaCerca.ForEach(Sub(l) l.SaveAs = True)
		' Users and comments are loaded in one query each, using all alert codes.
		' DW_Salva_AlertasCerca splits them per alert by CodAc.
		Dim lstCodAC = lstAlertaCerca.Select(Function(x) x.CodAc.Value).ToList
		lstAlertaCercaUsuarios = BOAlertaCercaUsuario.CarregaArray(lstCodAC, 0, Nothing, eDatabases.Producao).ToList
		lstAlertaCercaComentarios = BOAlertaCercaComentario.CarregaArray(lstCodAC, 0, Nothing, eDatabases.Producao).ToList

		oFiltroLocalEquipe = Nothing
		oFiltroDecisao = Nothing
		oFiltroObservacao = Nothing
		oFiltroClassificacaoChamado = Nothing
		oFiltroEvento = Nothing
		oFiltroAnexo = Nothing
		oFiltroFaturamento = Nothing
		oFiltroRespostasQuestoesRecepcao = Nothing
		oFiltroChamadoGtLoc = Nothing
	End Sub

	Private Shared Function AlertasNaoRepetidos(oFiltroAlertaCerca As FiltroAlertaCerca) As List(Of BOAlertaCerca)
		' Compares against lstAlertaCerca as it stands at the call, so the caller must AddRange
		' each result before the next query. Duplicates inside a single result are not removed.
		Return BOAlertaCerca.CarregaArray(oFiltroAlertaCerca, 0, Nothing).Where(Function(l) lstAlertaCerca.Exists(Function(ll) ll.CodAc.Value = l.CodAc.Value) = False).ToList
	End Function

	''' <summary>
	''' Deletes from Producao, in the Producao transaction, what the loaders read. Children go
	''' before parents: prescriptions, alert users and comments before alerts, team links before
	''' locals, and per-decision children before the decision. Patient, app, SOS and outsourced data
	''' follow, the call comes last, then its transport information. The call is saved first with
	''' SaveAs reset, while origin and destination are still cleared from loading.
	''' </summary>
	Private Shared Sub Prod_Salva(Optional ByVal _TransProd As Object = Nothing)
		oChamado.SaveAs = False
		oChamado.Salva(_TransProd)
		lstPrescricoesNovas.ForEach(Sub(l) l.Remove(_TransProd))
		lstAlertaCercaUsuarios.ForEach(Sub(l) l.Remove(_TransProd))
		lstAlertaCercaComentarios.ForEach(Sub(l) l.Remove(_TransProd))
		lstAlertaCerca.ForEach(Sub(l) l.Remove(_TransProd))

		For Each oLocal In lstLocais
			dicLocaisEquipes(oLocal.CodLocal).ForEach(Sub(l) l.Remove(_TransProd))
		Next
		For Each oDecisao In lstDecisoes
			dicDecisaoInfoEquipes(oDecisao.CodDecisao).ForEach(Sub(l) l.Remove(_TransProd))
			dicDecisaoInfoEquipeEquipamentos(oDecisao.CodDecisao).ForEach(Sub(l) l.Remove(_TransProd))
			For Each oEvento In dicDecisaoEventos(oDecisao.CodDecisao)
				' If Remove throws, the event is retried only when it is an Aguardar event older
				' than one day. In that case a Disponivel event is created for its team with
				' origin SAPHDWManager, and Remove is called again; any failure then propagates.
				' Other failures are swallowed and the loop continues. Example: an event stamped
				' 30 hours ago qualifies and one stamped 20 hours ago does not. An event with no
				' Datahora yields Nothing, which If treats as False.
				Try
					oEvento.Remove(_TransProd)
				Catch ex As Exception
					'se não puder remover o evento é pq a própria rotina da Remove mandou uma exception alegando conteúdo históricoe, contróle de tempo e tudo mais. Porém pode ser que contrariando esta lógica o evento esteja ai esperando há 1 dia e precisa ser migrado.
					Dim eventoAguarda1Dia As Boolean? = oEvento.Datahora < DateTime.Now.AddDays(-1)
					If oEvento.Evento = eEventos.Aguardar And eventoAguarda1Dia Then
						Dim eq As New BOEquipe
						eq.Carrega(oEvento.CodEquipe, _TransProd)
						Dim fde As New BOEvento.FabricaDeEventos
						fde.Cria(
										Nothing, eq, oEvento.CodUsuario, eOrigensEventos.SAPHDWManager, eEventos.Disponivel, "", "", "", DateTime.MinValue, False, 0, 0, Nothing, _TransProd, Nothing)
						Try
							oEvento.Remove(_TransProd)
						Catch
							Throw
						End Try
					End If
				End Try
			Next
			dicDecisaoCondutas(oDecisao.CodDecisao).ForEach(Sub(l) l.Remove(_TransProd))
			oDecisao.Remove(_TransProd)
		Next

		' New evaluations and evaluation items are removed before evaluations, and signatures
		' before patient terms.
		If lstAvaliacoesNovas IsNot Nothing AndAlso lstAvaliacoesNovas.Count > 0 Then lstAvaliacoesNovas.ForEach(Sub(l) l.Remove(_TransProd))
		If lstAvaliacoesItens IsNot Nothing AndAlso lstAvaliacoesItens.Count > 0 Then lstAvaliacoesItens.ForEach(Sub(l) l.Remove(_TransProd))
		If lstAvaliacoes IsNot Nothing AndAlso lstAvaliacoes.Count > 0 Then lstAvaliacoes.ForEach(Sub(l) l.Remove(_TransProd))
		If lstTermosAssinaturas IsNot Nothing AndAlso lstTermosAssinaturas.Count > 0 Then lstTermosAssinaturas.ForEach(Sub(l) l.Remove(_TransProd))
		If lstTermosPacientes IsNot Nothing AndAlso lstTermosPacientes.Count > 0 Then lstTermosPacientes.ForEach(Sub(l) l.Remove(_TransProd))
		If lstImpressoesBoletins IsNot Nothing AndAlso lstImpressoesBoletins.Count > 0 Then lstImpressoesBoletins.ForEach(Sub(l) l.Remove(_TransProd))

		If lstConversasMensagens IsNot Nothing AndAlso lstConversasMensagens.Count > 0 _
			Then lstConversasMensagens.ForEach(Sub(l) l.Remove(_TransProd))
		If lstAppChamados IsNot Nothing AndAlso lstAppChamados.Count > 0 _
			Then lstAppChamados.ForEach(Sub(l) l.Remove(_TransProd))
		If lstAppConversasCompletadas IsNot Nothing AndAlso lstAppConversasCompletadas.Count > 0 _
			Then lstAppConversasCompletadas.ForEach(Sub(l) l.Remove(_TransProd))
		If lstAppLigacoesCompletadas IsNot Nothing AndAlso lstAppLigacoesCompletadas.Count > 0 _
			Then lstAppLigacoesCompletadas.ForEach(Sub(l) l.Remove(_TransProd))

		' SOS answer items are removed before their answers, the reverse of the save order.
		If BOSOSDaldaren.ModuloSOSInstalado Then
			If lstSOSSatisfacaoRespostasItens IsNot Nothing AndAlso lstSOSSatisfacaoRespostasItens.Count > 0 Then lstSOSSatisfacaoRespostasItens.ForEach(Sub(l) l.Remove(_TransProd))
			If lstSOSSatisfacaoRespostas IsNot Nothing AndAlso lstSOSSatisfacaoRespostas.Count > 0 Then lstSOSSatisfacaoRespostas.ForEach(Sub(l) l.Remove(_TransProd))
			If lstSOSChamados IsNot Nothing AndAlso lstSOSChamados.Count > 0 Then lstSOSChamados.ForEach(Sub(l) l.Remove(_TransProd))
			If lstSOSLigacoesCompletadas IsNot Nothing AndAlso lstSOSLigacoesCompletadas.Count > 0 Then lstSOSLigacoesCompletadas.ForEach(Sub(l) l.Remove(_TransProd))
		End If

		lstFaturamento.ForEach(Sub(l) l.Remove(New BOOpcoes With {.Trans = _TransProd}))
		lstRespostasQuestoesRecepcao.ForEach(Sub(x) x.Remove(_TransProd))
		' DW_Salva switched these objects to DataWarehouse, so CurrentDB is set back to Producao
		' before Remove.
		lstChTerceirizadas.ForEach(Sub(l)
									   l.CurrentDB = eDatabases.Producao
									   l.Remove(_TransProd)
								   End Sub)
		lstAlertaTerceirizada.ForEach(Sub(l)
										  l.CurrentDB = eDatabases.Producao
										  l.Remove(_TransProd)
									  End Sub)

		' Volunteers are loaded only for calls with patients, so the list may be empty.
		If lstVoluntarios IsNot Nothing Then lstVoluntarios.ForEach(Sub(l) l.Remove(_TransProd))
		' The remaining records go before the call: patients, locals, observations, attachments,
		' classifications, call records and GtLoc rows.
		lstPacientes.ForEach(Sub(l) l.Remove(_TransProd))
		lstLocais.ForEach(Sub(l) l.Remove(_TransProd))
		lstObservacoes.ForEach(Sub(l) l.Remove(_TransProd))
		lstAnexos.ForEach(Sub(l) l.Remove(_TransProd))
		lstClassificacaoChamados.ForEach(Sub(l) l.Remove(_TransProd))
		lstLigacoes.ForEach(Sub(l) l.Remove(_TransProd))
		lstChamadosGtLoc.ForEach(Sub(l) l.Remove(_TransProd))

		If oChamadoDistancia.CodChamado IsNot Nothing Then oChamadoDistancia.Remove(_TransProd)

		oChamado.Remove(_TransProd)

		BOTransporteInformacao.Remove(oChamado.CodChamado, eDatabases.Producao, _TransProd)
	End Sub

	''' <summary>
	''' Migrates one call. The warehouse transaction is opened and filled before the production one
	''' is opened, and the warehouse is committed first. Returns True only after a success that brings
	''' nMaxSucessos to 0. Every failure is logged into the logs parameter and returns False.
	''' Example: nMaxSucessos = 1 returns True on the first success, while nMaxSucessos = 0 is
	''' decremented to -1 and never returns True.
	''' </summary>
	Public Shared Function Executa(ByVal nCodChamado As Integer, ByVal bPodeTransporteSemDestino As Boolean, ByVal Tipo As eSituacaoChamado, ByVal logs As List(Of Tuple(Of String, System.Diagnostics.EventLogEntryType)), ByRef HoraChamado As DateTime, ByRef iqtd As Integer, ByRef nMaxSucessos As Integer) As Boolean
		' Both handles start as Nothing. A failure during loading reaches the catch blocks before
		' either transaction has been created.
		Dim _TransProd As Object = Nothing
		Dim _TransDW As Object = Nothing
		Try
			'carga todos os dados do chamado na propriedade de classe oChamado
			Prod_Carrega_Chamado(nCodChamado)
			'carga os demais dados do Chamado na memória
			Prod_Carrega_DemaisDados()
			_TransDW = DBControl.CriaTransacao(eDatabases.DataWarehouse)
			'salva o chamado no banco DW
			DW_Salva(bPodeTransporteSemDestino, _TransDW)

			'libera as reservas marcadas
			_TransProd = DBControl.CriaTransacao(eDatabases.Producao)
			' Ticket reserves are released with Arquivamento set, dated by the current time read
			' in the Producao transaction, before the call's data is removed.
			EVTADOR.BOChamadoTicket.LiberaReserva(oChamado.CodChamado, New BOChamadoTicket.Reserva With {.Arquivamento = True, .Data = BOMisc.DataHoraAtual(_TransProd, Nothing)}, eDatabases.Producao, _TransProd)
			'exclui o chamado do banco de produção
			Prod_Salva(_TransProd)
			' Each distinct patient of a decision that has a destination hospital and no
			' CienteViewer is passed to AtualizaEncaminhamentoSeHouver in the Producao
			' transaction.
			lstDecisoes.Where(Function(x) x.CodHospitalDestino IsNot Nothing AndAlso x.CienteViewer Is Nothing).Select(Function(p) p.CodPaciente.Value).Distinct.ToList.ForEach(Sub(pp) AtualizaEncaminhamentoSeHouver(pp, _TransProd))

			'necessário apenas para controle de + e - o número de chamados migrados em tempo real
			iqtd += 1

			'Salva a Observação das Bandeiras
			SalvaObservacaoBandeiras(lstPacientes, BOBandeira.CarregaDicionario, _TransDW)

			DBControl.FinalizaTransacao(_TransDW, True)
			DBControl.FinalizaTransacao(_TransProd, True)

			nMaxSucessos -= 1
			If nMaxSucessos = 0 Then Return True

		Catch Aex As ApplicationException
			' Dependency failures roll back both transactions. The check uses Aex.ToString, so
			' text from inner exceptions and the stack trace also matches. When
			' CHAMADOS_ANDAMENTOS_FK appears and the call is Interrompido or Encerrado, the call's
			' andamento row is deleted outside any transaction and nothing is logged. Otherwise an
			' Information entry records that the call was kept.
			If Aex.Message.Contains("WErroDependencia") Then
				DBControl.FinalizaTransacao(_TransProd, False)
				DBControl.FinalizaTransacao(_TransDW, False)
				If Aex.ToString.Contains("CHAMADOS_ANDAMENTOS_FK") AndAlso (Tipo = eSituacaoChamado.Interrompido Or Tipo = eSituacaoChamado.Encerrado) Then
					Dim oAndamento As New BOAndamento
					oAndamento.CarregaAK1(oChamado.CodChamado.Value, Nothing)
					oAndamento.Remove(Nothing)
				Else
					logs.Add(New Tuple(Of String, EventLogEntryType)(String.Format("Chamado {0} mantido por regras de Dependência. Este chamado será migrado mais tarde. Detalhes: {1}, tipo {2}",
																		oChamado.CodChamado.Value,
																		Aex.ToString,
																		Tipo), EventLogEntryType.Information))
				End If
			Else
				' Any other ApplicationException rolls back both transactions and is logged as an
				' Error. The call code is included when it has a value.
				DBControl.FinalizaTransacao(_TransProd, False)
				DBControl.FinalizaTransacao(_TransDW, False)
				If oChamado IsNot Nothing AndAlso oChamado.CodChamado.HasValue Then
					logs.Add(New Tuple(Of String, EventLogEntryType)(String.Format("{0} (Inner Loop AppEx), {1}, oChamado {2}", Aex.ToString, Tipo, oChamado.CodChamado.Value), EventLogEntryType.Error))
				Else
					logs.Add(New Tuple(Of String, EventLogEntryType)(String.Format("{0} (Inner Loop AppEx), {1}", Aex.ToString, Tipo), EventLogEntryType.Error))
				End If

			End If
		Catch ex As Exception
			' Non-application exceptions are also rolled back and logged, without the call code.
			DBControl.FinalizaTransacao(_TransProd, False)
			DBControl.FinalizaTransacao(_TransDW, False)
			logs.Add(New Tuple(Of String, EventLogEntryType)(String.Format("{0} (Inner Loop), {1}", ex.ToString, Tipo), EventLogEntryType.Error))
		Finally
			' HoraChamado is set on every path. A call without HoraInicio gives Nothing, which for
			' DateTime is DateTime.MinValue. oChamado is always non-null here because
			' Prod_Carrega_Chamado assigns a new instance before anything can fail.
			If oChamado.HoraInicio.HasValue Then HoraChamado = oChamado.HoraInicio.Value Else HoraChamado = Nothing
			_TransDW = Nothing
			_TransProd = Nothing
			' Dropping the call reference and the transaction handles, then forcing GC.Collect,
			' releases the large loaded graph between calls.
			oChamado = Nothing
			GC.Collect()
		End Try

		Return False
	End Function

	''' <summary>
	''' Adds one Normal observation per patient to DataWarehouse, as SAPHAdmin, listing client,
	''' patient and the names of that patient's flags. It runs only when at least one flag is
	''' defined and the UtilizarClienteIdentificado parameter is on; an unset parameter counts as
	''' off. It uses the DataWarehouse transaction and runs after Prod_Salva.
	''' </summary>
	Private Shared Sub SalvaObservacaoBandeiras(ByVal lstPacientes As List(Of BOPaciente), ByVal bandeiras As Dictionary(Of Integer, BOBandeira), ByVal oTransHist As Object)
		If bandeiras.Count > 0 Then
			If BOParametro.CacheValorBit(eParametros.UtilizarClienteIdentificado, Nothing).GetValueOrDefault(False) Then
				For Each oPaciente As BOPaciente In lstPacientes
					Dim oObservacao As New BOObservacao
					oObservacao.CodChamado = oPaciente.CodChamado
					oObservacao.CodUsuario = eUsuariosEspeciais.SAPHAdmin
					oObservacao.TipoObservacao = eTipoObservacao.Normal
					oObservacao.Datahora = BOMisc.DataHoraAtual(oTransHist, Nothing)
					oObservacao.CurrentDB = eDatabases.DataWarehouse
					oObservacao.Obs = $" CLIENTE: {oPaciente.NomeCliente}{vbCrLf}PACIENTE: {oPaciente.Nome}{vbCrLf}BANDEIRAS: {ListaNomeBandeiras(oPaciente, bandeiras)}"
					oObservacao.Salva(oTransHist)
				Next
			End If
		End If
	End Sub


	''' <summary>
	''' Bandeiras is read as a string in which position n, 1-based from BOBandeira.Posicao, holds
	''' "1" when that flag applies. Example: "0101" with flags at positions 2, 4 and 6 yields the
	''' names for 2 and 4, and 6 is ignored as past the end. Matching names are joined with commas
	''' in dictionary order. A Posicao of 0 would index -1 and throw.
	''' </summary>
	Private Shared Function ListaNomeBandeiras(ByVal paciente As BOPaciente, ByVal bandeiras As Dictionary(Of Integer, BOBandeira)) As String
		Dim ary As Char() = paciente.Bandeiras.ToCharArray
		Dim list As New List(Of String)
		For Each bandeira As BOBandeira In bandeiras.Values
			If bandeira.Posicao <= ary.Length AndAlso ary(bandeira.Posicao - 1) = "1" Then
				list.Add(bandeira.Nome)
			End If
		Next
		If list.Count = 0 Then Return ML.Valor("WSemBandeiras")
		Return String.Join(",", list)
	End Function

End Class
