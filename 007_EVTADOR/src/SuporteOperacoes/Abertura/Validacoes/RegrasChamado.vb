' Validates the basic call data of a call-opening request and reports at most one problem.
' AplicaRegra stores the request in `_info`, then runs four checks in a fixed order, stopping at
' the first that returns a message: the call exists, its reason, the requester name, then the user
' and service codes. The existence check must come first because the later checks dereference
' `_info.Chamado` without testing it. Success returns Nothing, not an empty list.
Imports System.Data.SqlClient
Imports SAPHPBO.Enumeradores
Imports Newtonsoft.Json
Imports SyleNia
Imports System.Collections.Generic

Namespace SuporteOperacoes.Abertura.Validacoes
	Public Class RegrasChamado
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

		''' <summary>
		''' The `trans` argument is accepted for the interface but not read here, so the checks run
		''' outside any caller transaction.
		''' </summary>
		Public Function AplicaRegra(info As ChamadoAberturaDados, Optional trans As Object = Nothing) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoAbertura.AplicaRegra
			InicializaVars(info)

			Dim aviso As RegraMensagemValidacao = AvaliaChamado()

			If aviso Is Nothing Then
				aviso = AvaliaMotivo()
			End If

			If aviso Is Nothing Then
				aviso = AvaliaSolicitante()
			End If

			If aviso Is Nothing Then
				aviso = AvaliaObrigatorios()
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

		Private Function AvaliaChamado() As RegraMensagemValidacao
			If _info Is Nothing OrElse _info.Chamado Is Nothing Then
				Return New RegraMensagemValidacao With {.Escopo = "Chamado", .Mensagem = "Sem dados de chamado!"}
			End If

			Return Nothing
		End Function

		Private Function AvaliaMotivo() As RegraMensagemValidacao
			' HasValue is tested first so IsDefined only sees a real value; a numeric reason that
			' matches no eMotivo member gets the "inválido" message instead.
			If Not _info.Chamado.Motivo.HasValue Then
				Return New RegraMensagemValidacao With {.Escopo = "Chamado.Motivo", .Mensagem = "Motivo do chamado não informado!"}
			ElseIf [Enum].IsDefined(GetType(eMotivo), _info.Chamado.Motivo.Value) = False Then
				Return New RegraMensagemValidacao With {.Escopo = "Chamado.Motivo", .Mensagem = "Motivo inválido para o chamado!"}
			End If

			Return Nothing
		End Function

		Private Function AvaliaSolicitante() As RegraMensagemValidacao
			' The requester name is required only for a transport call that is not interrupted and
			' whose user is a health unit; an interrupted transport call from a health unit passes
			' with a blank name.
			If _info.Chamado.Situacao <> eSituacaoChamado.Interrompido Then
				If _info.Chamado.Motivo = eMotivo.Transporte Then
					If BOUsuario.EhUnidadeDeSaude(_info.Chamado.CodUsuario) AndAlso String.IsNullOrWhiteSpace(_info.Chamado.SolicitanteNome) Then
						Return New RegraMensagemValidacao With {.Escopo = "Chamado.SolicitanteNome", .Mensagem = "Solicitante não informado!"}
					End If
				End If
			End If

			Return Nothing
		End Function

		Private Function AvaliaObrigatorios() As RegraMensagemValidacao
			' The user is checked before the service, so when both are missing only the user
			' message is returned.
			If _info.Chamado.CodUsuario Is Nothing Then
				Return New RegraMensagemValidacao With {.Escopo = "Chamado.CodUsuario", .Mensagem = "Usuário não informado!"}
			ElseIf _info.Chamado.CodServico Is Nothing Then
				Return New RegraMensagemValidacao With {.Escopo = "Chamado.CodServico", .Mensagem = "Serviço não informado!"}
			Else
				Return Nothing
			End If

		End Function

	End Class
End Namespace
