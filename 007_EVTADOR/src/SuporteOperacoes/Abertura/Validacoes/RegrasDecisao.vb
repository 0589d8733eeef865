' Validates the decision that may be submitted together with a call opening, returning at most one
' message. AplicaRegra runs four checks in order: required information, the decision's own rules,
' the diagnosis code, and agreement with the call. It stops at the first failure. When no decision
' is present, only the first check can fail, and only for a transport request from a health unit.
' The diagnosis check reads service and global parameters, so its outcome depends on stored
' configuration as well as on the request.
Imports System.Data.SqlClient
Imports SAPHPBO.Enumeradores
Imports Newtonsoft.Json
Imports SyleNia
Imports System.Collections.Generic

Namespace SuporteOperacoes.Abertura.Validacoes
	Public Class RegrasDecisao
		Implements IRegraValidacaoAbertura

		Private _Ordem As Integer

		Public Property Ordem As Integer Implements IRegraValidacaoAbertura.Ordem
			Get
				Return _Ordem
			End Get
			Set(value As Integer)
				_Ordem = value
			End Set
		End Property

		Dim _info As ChamadoAberturaDados
		Dim _usuario As BOUsuario

		Public Function AplicaRegra(info As ChamadoAberturaDados, Optional trans As Object = Nothing) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoAbertura.AplicaRegra
			InicializaVars(info)

			Dim aviso As RegraMensagemValidacao = AvaliaInformacoes()

			If aviso Is Nothing Then
				aviso = AvaliaDecisao()
			End If

			If aviso Is Nothing Then
				aviso = AvaliaDiagnostico()
			End If

			If aviso Is Nothing Then
				aviso = AvaliaChamado()
			End If

			If aviso Is Nothing Then
				Return Nothing
			Else
				Return New List(Of RegraMensagemValidacao) From {aviso}
			End If
		End Function

		Private Sub InicializaVars(info As ChamadoAberturaDados)
			_info = info
			_usuario = Nothing
		End Sub

		Private Function AvaliaInformacoes() As RegraMensagemValidacao
			' Without a decision, only transport calls from a health-unit user are rejected; any
			' other call may open with no decision.
			If _info.Decisao Is Nothing Then
				If _info.Chamado.Motivo = eMotivo.Transporte AndAlso BOUsuario.EhUnidadeDeSaude(_info.Chamado.CodUsuario) Then
					Return New RegraMensagemValidacao With {.Escopo = "Decisao", .Mensagem = "Solicitação de transporte realizada por estabelecimento de saúde necessita de uma decisão."}
				End If
			Else
				' Once a decision exists, a patient is mandatory whatever the call's reason.
				If _info.Paciente Is Nothing Then
					Return New RegraMensagemValidacao With {.Escopo = "Paciente", .Mensagem = "Decisão informada sem dados do paciente!"}
				End If

				' An undefined gravity is tolerated when a transport reason code is present; e.g.
				' a gravity outside eGravidades passes if CodMotivoTransporte is set. The value is
				' converted to Byte before the IsDefined test.
				If _info.Decisao.Gravidade IsNot Nothing AndAlso Not [Enum].IsDefined(GetType(eGravidades), CByte(_info.Decisao.Gravidade.Value)) Then
					If _info.Decisao.CodMotivoTransporte Is Nothing Then
						Return New RegraMensagemValidacao With {.Escopo = "Decisao.Gravidade", .Mensagem = "A gravidade informada na decisão é inválida!"}
					End If
				End If

				' Transport calls need both the transport reason and the transport type; the
				' reason is reported first when both are missing.
				If _info.Chamado.Motivo = eMotivo.Transporte AndAlso _info.Decisao.CodMotivoTransporte Is Nothing Then
					Return New RegraMensagemValidacao With {.Escopo = "Decisao.CodMotivoTransporte", .Mensagem = "Motivo do Transporte não informado!"}
				End If

				If _info.Chamado.Motivo = eMotivo.Transporte AndAlso _info.Decisao.CodTptran Is Nothing Then
					Return New RegraMensagemValidacao With {.Escopo = "Decisao.CodTptran", .Mensagem = "Tipo de Transporte não informado!"}
				End If
			End If

			Return Nothing
		End Function

		Private Function AvaliaDecisao() As RegraMensagemValidacao
			If _info.Decisao IsNot Nothing Then
				' Interrupted calls reject any decision before its type or contents are examined.
				If _info.Chamado.Situacao = eSituacaoChamado.Interrompido Then
					Return New RegraMensagemValidacao With {.Escopo = "Decisao", .Mensagem = "Chamados interrompidos não podem ter uma decisão!"}
				End If

				' A missing TipoDecisao counts as Nenhuma and fails: the decision taken with the opening is of type 1.
				If _info.Decisao.TipoDecisao.GetValueOrDefault(eTipoDecisao.Nenhuma) <> eTipoDecisao.Primeira Then
					Return New RegraMensagemValidacao With {.Escopo = "Decisao.TipoDecisao", .Mensagem = "Decisão conjunta com a abertura de chamado deve ser do tipo 1!"}
				End If

				If _info.Decisao.Decisao Is Nothing Then
					Return New RegraMensagemValidacao With {.Escopo = "Decisao.Decisao", .Mensagem = "Decisão não informada!"}
				Else
					' Only Transportar, MantemRegulacao and Orientar are accepted at opening.
					' Transportar needs both a team and an activation code, with the team reported
					' first. Any other value is named in the message through
					' BODecisoes.Valor2Texto.
					Select Case _info.Decisao.Decisao
						Case eDecisoes.Transportar
							If _info.Decisao.CodEquipe Is Nothing Then
								Return New RegraMensagemValidacao With {.Escopo = "Decisao.CodEquipe", .Mensagem = "Este tipo de decisão requer uma equipe!"}
							End If
							If _info.Decisao.CodigoAcionamento Is Nothing Then
								Return New RegraMensagemValidacao With {.Escopo = "Decisao.CodigoAcionamento", .Mensagem = "Este tipo de decisão requer um código de acionamento!"}
							End If
						Case eDecisoes.MantemRegulacao
							If _info.Decisao.CodMotivoManterRegulacao Is Nothing Then
								Return New RegraMensagemValidacao With {.Escopo = "Decisao.CodMotivoManterRegulacao", .Mensagem = "Este tipo de decisão requer um motivo para manter em regulação!"}
							End If
						Case eDecisoes.Orientar
							'ok
						Case Else
							Return New RegraMensagemValidacao With {.Escopo = "Decisao.Decisao", .Mensagem = $"Decisão '{BODecisoes.Valor2Texto(CType(_info.Decisao.Decisao, eDecisoes))}' não prevista na abertura de chamados!"}
					End Select
				End If
			End If

			Return Nothing
		End Function

		Private Function AvaliaDiagnostico() As RegraMensagemValidacao
			If _info.Decisao IsNot Nothing Then
				If _info.Chamado.Motivo = eMotivo.Transporte Then
					Dim pacienteExisteTransporte As Boolean = False

					' For a health-unit user, the choice between type of help and CID10 comes from
					' a service parameter keyed by the default central, the call's service and the
					' origin hospital. Any other user falls back to the global
					' PacienteExistenteTransporte flag, which is False when unset.
					If BOUsuario.EhUnidadeDeSaude(_info.Chamado.CodUsuario) Then
						Dim p As New BOParametroServico
						Dim central As New BOCentral
						' CarregaPadrao must run first so that CodCentral is filled before it is
						' used as a key in CarregaAK1.
						central.CarregaPadrao(Nothing)
						' A missing parameter row is itself a failure, rather than falling back to
						' requiring CID10.
						If Not p.CarregaAK1(BOParametroServico.eTiposParametro.TipoSocorroCid, central.CodCentral, _info.Chamado.CodServico, _info.Origem.CodHospital, Nothing) Then
							Return New RegraMensagemValidacao With {.Escopo = "Chamado.CodServico", .Mensagem = $"Não foi possível carregar a parametrização do serviço ({BOParametroServico.eTiposParametro.TipoSocorroCid})."}
						End If

						' Only a stored TipoSocorro asks for the type of help. A missing value
						' counts as CID, so with ValorInt Nothing or CID a CID10 is required instead.
						pacienteExisteTransporte = p.ValorInt.GetValueOrDefault(eParametroCidTipoSocorro.CID) = eParametroCidTipoSocorro.TipoSocorro
					Else
						pacienteExisteTransporte = BOParametro.ExtraiValorBoolean(eParametros.PacienteExistenteTransporte, Nothing, Nothing).GetValueOrDefault(False)
					End If

					' True requires CodTs and False requires CodCid10; e.g. ValorInt = TipoSocorro
					' demands CodTs, while an unset ValorInt demands CodCid10.
					If pacienteExisteTransporte Then
						If _info.Decisao.CodTs Is Nothing Then
							Return New RegraMensagemValidacao With {.Escopo = "Decisao.CodTs", .Mensagem = "Tipo de Socorro não informado para a decisão!"}
						End If
					Else
						If _info.Decisao.CodCid10 Is Nothing Then
							Return New RegraMensagemValidacao With {.Escopo = "Decisao.CodCid10", .Mensagem = "CID10 não informada para a decisão!"}
						End If
					End If
				Else
					' Non-transport reasons use the PacienteExistenteSocorro flag the same way:
					' True asks for CodTs, and False or unset asks for CodCid10.
					If BOParametro.ExtraiValorBoolean(eParametros.PacienteExistenteSocorro, Nothing, Nothing).GetValueOrDefault(False) Then
						If _info.Decisao.CodTs Is Nothing Then
							Return New RegraMensagemValidacao With {.Escopo = "Decisao.CodTs", .Mensagem = "Tipo de Socorro não informado para a decisão!"}
						End If
					Else
						If _info.Decisao.CodCid10 Is Nothing Then
							Return New RegraMensagemValidacao With {.Escopo = "Decisao.CodCid10", .Mensagem = "CID10 não informada para a decisão!"}
						End If
					End If
				End If
			End If

			Return Nothing
		End Function

		Private Function AvaliaChamado() As RegraMensagemValidacao
			If _info.Decisao IsNot Nothing Then
				' The decision's user and gravity must match the call's, as judged by
				' BOMisc.Mudou. The user is compared first.
				If BOMisc.Mudou(_info.Chamado.CodUsuario, _info.Decisao.CodUsuario) Then
					Return New RegraMensagemValidacao With {.Escopo = "Decisao.CodUsuario", .Mensagem = "Usuário informado para o chamado é diferente do usuário informado para a decisão!"}
				End If

				If BOMisc.Mudou(_info.Chamado.Gravidade, _info.Decisao.Gravidade) Then
					Return New RegraMensagemValidacao With {.Escopo = "Decisao.Gravidade", .Mensagem = "Gravidade informada para o chamado é diferente da gravidade informada para a decisão!"}
				End If
			End If

			Return Nothing
		End Function

	End Class
End Namespace
