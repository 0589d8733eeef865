' Validates the destination location of a call opening and returns at most one message.
' AplicaRegra runs seven checks in order: destination presence, neighbourhood, city, address,
' hospital, ground transport and air transport. It stops at the first failure. NecessitaDestino
' decides whether a destination is mandatory: only for non-interrupted transport calls, and only
' while the TransporteSemDestino parameter is off. Any non-transport reason rejects a destination
' outright, and the hospital and neighbourhood lookups run whenever their codes are given.
Imports System.Data.SqlClient
Imports SAPHPBO.Enumeradores
Imports System.Collections.Generic

Namespace SuporteOperacoes.Abertura.Validacoes
	Public Class RegrasDestino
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

		''' <summary>
		''' Reads the TransporteSemDestino parameter on first use and caches it; an unset parameter
		''' counts as False, so destinations stay required.
		''' </summary>
		Private ReadOnly Property PermiteTransporteSemDestino As Boolean
			Get
				If _PermiteTransporteSemDestino Is Nothing Then
					_PermiteTransporteSemDestino = BOParametro.ExtraiValorBoolean(eParametros.TransporteSemDestino, Nothing, Nothing).GetValueOrDefault(False)
				End If

				Return _PermiteTransporteSemDestino.GetValueOrDefault(False)
			End Get
		End Property
		''' <summary>
		''' Nothing means not yet read. InicializaVars does not clear it, so the cached value
		''' survives later AplicaRegra calls on the same instance.
		''' </summary>
		Private _PermiteTransporteSemDestino As Boolean?

		Private ReadOnly Property NecessitaDestino As Boolean
			Get
				' An unset Motivo counts as NaoDefinido, so only an explicit Transporte reason can
				' make a destination mandatory.
				If _info.Chamado.Motivo.GetValueOrDefault(eMotivo.NaoDefinido) = eMotivo.Transporte AndAlso _info.Chamado.Situacao.GetValueOrDefault(2) <> eSituacaoChamado.Interrompido Then
					Return Not PermiteTransporteSemDestino
				End If

				Return False
			End Get
		End Property

		Public Function AplicaRegra(info As ChamadoAberturaDados, Optional trans As Object = Nothing) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoAbertura.AplicaRegra
			InicializaVars(info)

			Dim aviso As RegraMensagemValidacao = AvaliaDestino()

			If aviso Is Nothing Then
				aviso = AvaliaBairro()
			End If

			If aviso Is Nothing Then
				aviso = AvaliaCidade()
			End If

			If aviso Is Nothing Then
				aviso = AvaliaEndereco()
			End If

			If aviso Is Nothing Then
				aviso = AvaliaHospital()
			End If

			If aviso Is Nothing Then
				' The ground check runs before the air check, so when a destination flags both,
				' the ground message is the one returned.
				aviso = AvaliaRemocaoTerrestre()
			End If

			If aviso Is Nothing Then
				aviso = AvaliaRemocaoAerea()
			End If

			If aviso Is Nothing Then
				Return Nothing
			Else
				Return New List(Of RegraMensagemValidacao) From {aviso}
			End If
		End Function

		Private Sub InicializaVars(info As ChamadoAberturaDados)
			_info = info

		End Sub

		Private Function AvaliaDestino() As RegraMensagemValidacao
			If _info.Destino Is Nothing Then
				If NecessitaDestino Then
					Return New RegraMensagemValidacao With {.Escopo = "Destino", .Mensagem = "Destino não especificado."}
				End If
			Else
				' Any destination on a non-transport call is an error, including a call with no
				' reason, which is shown as Valor2Texto(NaoDefinido).
				If _info.Chamado.Motivo.GetValueOrDefault(eMotivo.NaoDefinido) <> eMotivo.Transporte Then
					Return New RegraMensagemValidacao With {.Escopo = "Destino", .Mensagem = $"Chamados de {BOMotivo.Valor2Texto(_info.Chamado.Motivo.GetValueOrDefault(eMotivo.NaoDefinido))} não podem ter destino definido na abertura."}
				End If
			End If

			Return Nothing
		End Function

		Private Function AvaliaBairro() As RegraMensagemValidacao
			Dim destino As BOLocal = _info.Destino

			If destino IsNot Nothing Then
				' A missing neighbourhood matters only when a destination is required. A code that
				' is given must load and must be active, and an unset Ativo counts as inactive.
				If destino.CodBairro Is Nothing Then
					If NecessitaDestino Then
						Return New RegraMensagemValidacao With {.Escopo = "Destino.CodBairro", .Mensagem = "Bairro do local de destino não especificado."}
					End If
				Else
					Dim bairro As New BOBairro

					If Not bairro.Carrega(destino.CodBairro.Value, Nothing) Then
						Return New RegraMensagemValidacao With {.Escopo = "Destino.CodBairro", .Mensagem = $"Bairro de destino {destino.CodBairro} não encontrado."}
					End If

					If bairro IsNot Nothing Then
						'já foi validado se o bairro carregado foi encontrado, então
						'não tem como dela ser Nothing para exibir uma msg ao usuário.
						If Not bairro.Ativo.GetValueOrDefault(False) Then
							Return New RegraMensagemValidacao With {.Escopo = "Destino.CodBairro", .Mensagem = $"Bairro de destino '{bairro.Nome}' não está ativo."}
						End If
					End If
				End If

			End If

			Return Nothing
		End Function

		Private Function AvaliaCidade() As RegraMensagemValidacao
			Dim destino As BOLocal = _info.Destino

			If destino IsNot Nothing Then
				If destino.CodBairro IsNot Nothing Then
					' Runs only when a neighbourhood code exists and after AvaliaBairro has
					' passed; an unset Ativo on the city counts as inactive.
					If Not destino.Bairro.Cidade.Ativo.GetValueOrDefault(False) Then
						Return New RegraMensagemValidacao With {.Escopo = "Destino.CodBairro", .Mensagem = $"Cidade de destino '{destino.Bairro.Cidade.Nome}' não está ativa."}
					End If
				End If
			End If

			Return Nothing
		End Function

		Private Function AvaliaEndereco() As RegraMensagemValidacao
			Dim destino As BOLocal = _info.Destino

			If destino IsNot Nothing AndAlso NecessitaDestino Then
				' Either the address or the reference is enough; the check fails only when both
				' are blank or whitespace.
				If String.IsNullOrWhiteSpace(destino.Endereco) AndAlso String.IsNullOrWhiteSpace(destino.Referencia) Then
					Return New RegraMensagemValidacao With {.Escopo = "Destino.Endereco", .Mensagem = "Um endereço ou uma referência devem ser informados para definir o destino."}
				End If
			End If

			Return Nothing
		End Function

		Private Function AvaliaHospital() As RegraMensagemValidacao
			Dim destino As BOLocal = _info.Destino

			' The hospital is checked even when a destination is not required, and it must exist.
			If destino IsNot Nothing AndAlso destino.CodHospital IsNot Nothing Then
				Dim hospital As New BOHospital

				If Not hospital.Carrega(_info.Destino.CodHospital) Then
					Return New RegraMensagemValidacao With {.Escopo = "Destino.CodHospital", .Mensagem = $"Hospital de destino {destino.CodHospital} não encontrado."}
				End If

				' With an unknown Situacao or an interrupted call, the active test is skipped.
				' Only an explicit False on Ativo fails; Nothing passes.
				If _info.Chamado.Situacao IsNot Nothing AndAlso _info.Chamado.Situacao <> eSituacaoChamado.Interrompido Then
					If hospital.Ativo IsNot Nothing AndAlso Not hospital.Ativo.GetValueOrDefault(False) Then
						Return New RegraMensagemValidacao With {.Escopo = "Destino.CodHospital", .Mensagem = $"Hospital de destino '{hospital.Nome}' está inativo."}
					End If
				End If
			End If

			Return Nothing
		End Function

		Private Function AvaliaRemocaoAerea() As RegraMensagemValidacao
			Dim destino As BOLocal = _info.Destino

			If destino IsNot Nothing AndAlso NecessitaDestino Then
				' Air transport needs the company and then the aircraft setup; e.g. UtilizarAerea
				' True with both missing reports only the company.
				If destino.UtilizarAerea.GetValueOrDefault(False) Then
					If destino.CodTranspAereo Is Nothing Then
						Return New RegraMensagemValidacao With {.Escopo = "Destino.CodTranspAereo", .Mensagem = "Empresa de transporte áereo não informada no destino."}
					End If
					If destino.CodSetup Is Nothing Then
						Return New RegraMensagemValidacao With {.Escopo = "Destino.CodSetup", .Mensagem = "Setup da aeronave não informado no destino."}
					End If
				End If
			End If

			Return Nothing
		End Function

		Private Function AvaliaRemocaoTerrestre() As RegraMensagemValidacao
			Dim destino As BOLocal = _info.Destino

			If destino IsNot Nothing AndAlso NecessitaDestino Then
				' Ground transport with a team needs the ground removal company code; an unset
				' UtilizarEquipe skips this check.
				If destino.UtilizarEquipe.GetValueOrDefault(False) Then
					If destino.CodAmb Is Nothing Then
						Return New RegraMensagemValidacao With {.Escopo = "Destino.CodAmb", .Mensagem = "Empresa de remoção terrestre não informada no destino."}
					End If
				End If
			End If

			Return Nothing
		End Function

	End Class
End Namespace
