' Validates the patient data of a call opening and its agreement with the call, returning at most
' one message. AplicaRegra first checks the patient's own fields, then compares the name, sex, age
' and months stored on the call with the patient's. It stops at the first failure. With no
' patient, the call must carry none of those fields, and success returns Nothing.
Imports System.Data.SqlClient
Imports SAPHPBO.Enumeradores
Imports Newtonsoft.Json
Imports SyleNia
Imports System.Collections.Generic

Namespace SuporteOperacoes.Abertura.Validacoes
	Public Class RegrasPaciente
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
			' A missing Situacao counts as Aguardando. Cancelled calls skip all patient field checks
			' below.
			If _info.Chamado.Situacao.GetValueOrDefault(eSituacaoChamado.Aguardando) <> eSituacaoChamado.Interrompido Then
				If _info.Paciente Is Nothing Then
					' A patient is required only for Socorro and Transporte reasons; other reasons
					' may leave it out.
					If {eMotivo.Socorro, eMotivo.Transporte}.Contains(CType(_info.Chamado.Motivo, eMotivo)) Then
						Return New RegraMensagemValidacao With {.Escopo = "Paciente", .Mensagem = "Sem dados do paciente!"}
					End If
				End If

				If _info.Paciente IsNot Nothing Then
					' Ignored identification is refused only for transport; for other reasons the
					' field checks below still apply.
					If _info.Paciente.IdentIgnorada.GetValueOrDefault(False) Then
						If _info.Chamado.Motivo = eMotivo.Transporte Then
							Return New RegraMensagemValidacao With {.Escopo = "Paciente.IdentIgnorada", .Mensagem = "É necessário identificar o paciente em chamados de transporte!"}
						End If
					End If

					If String.IsNullOrWhiteSpace(_info.Paciente.Nome) Then
						Return New RegraMensagemValidacao With {.Escopo = "Paciente.Nome", .Mensagem = "Nome do paciente não informado!"}
					End If

					If String.IsNullOrWhiteSpace(_info.Paciente.Sexo) Then
						Return New RegraMensagemValidacao With {.Escopo = "Paciente.Sexo", .Mensagem = "Sexo do paciente não informado!"}
					End If

					' The comparison is made upper-cased, so "m" and "f" pass; the blank test
					' above keeps ToUpper from receiving Nothing.
					If Not {"M", "F"}.Contains(_info.Paciente.Sexo.ToUpper()) Then
						Return New RegraMensagemValidacao With {.Escopo = "Paciente.Sexo", .Mensagem = "O sexo informado do paciente é inválido!"}
					End If

					If _info.Paciente.Idade Is Nothing Then
						Return New RegraMensagemValidacao With {.Escopo = "Paciente.Idade", .Mensagem = "Idade do paciente não informada."}
					End If

					' Age must lie in 0..120 inclusive; e.g. 120 passes and 121 fails.
					If _info.Paciente.Idade < 0 OrElse _info.Paciente.Idade > 120 Then
						Return New RegraMensagemValidacao With {.Escopo = "Paciente.Idade", .Mensagem = "A idade do paciente é inválida."}
					End If

					' Months are optional, but when given they must be within 0..11; e.g. 12
					' fails.
					If _info.Paciente.Meses IsNot Nothing Then
						If _info.Paciente.Meses < 0 OrElse _info.Paciente.Meses > 11 Then
							Return New RegraMensagemValidacao With {.Escopo = "Paciente.Meses", .Mensagem = "A idade em meses do paciente é inválida."}
						End If
					End If

				End If
			End If

			Return Nothing
		End Function

		Private Function AvaliaChamado() As RegraMensagemValidacao
			' Unlike AvaliaInformacoes, this runs whatever the call's situation. Mismatches are
			' judged by BOMisc.Mudou in the order name, sex, age, months.
			If _info.Paciente IsNot Nothing Then
				If BOMisc.Mudou(_info.Chamado.Paciente, _info.Paciente.Nome) Then
					Return New RegraMensagemValidacao With {.Escopo = "Paciente.Nome", .Mensagem = "Nome do paciente diferente do nome no chamado!"}
				End If

				If BOMisc.Mudou(_info.Chamado.Sexo, _info.Paciente.Sexo) Then
					Return New RegraMensagemValidacao With {.Escopo = "Paciente.Sexo", .Mensagem = "Sexo do paciente diferente do sexo no chamado!"}
				End If

				If BOMisc.Mudou(_info.Chamado.Idade, _info.Paciente.Idade) Then
					Return New RegraMensagemValidacao With {.Escopo = "Paciente.Idade", .Mensagem = "Idade do paciente diferente da idade no chamado!"}
				End If

				If BOMisc.Mudou(_info.Chamado.Meses, _info.Paciente.Meses) Then
					Return New RegraMensagemValidacao With {.Escopo = "Paciente.Meses", .Mensagem = "Idade do paciente em meses diferente da idade em meses no chamado!"}
				End If
			Else
				' Without a patient, any of these fields on the call is an error. The name is read
				' from Chamado.Paciente but reported under the scope "Chamado.Nome".
				If Not String.IsNullOrWhiteSpace(_info.Chamado.Paciente) Then
					Return New RegraMensagemValidacao With {.Escopo = "Chamado.Nome", .Mensagem = "Nome do paciente informado em chamado sem pacientes!"}
				End If

				If Not String.IsNullOrWhiteSpace(_info.Chamado.Sexo) Then
					Return New RegraMensagemValidacao With {.Escopo = "Chamado.Sexo", .Mensagem = "Sexo do paciente informado em chamado sem pacientes!"}
				End If

				If _info.Chamado.Idade IsNot Nothing Then
					Return New RegraMensagemValidacao With {.Escopo = "Chamado.Idade", .Mensagem = "Idade do paciente informada em chamado sem pacientes!"}
				End If

				If _info.Chamado.Meses IsNot Nothing Then
					Return New RegraMensagemValidacao With {.Escopo = "Chamado.Meses", .Mensagem = "Idade do paciente em meses informada em chamado sem pacientes!"}
				End If

			End If

			Return Nothing
		End Function

	End Class
End Namespace
