' Saves the closing chat message for a call when an app chat record with CodAppConversaCompletadaI
' 0 exists for it. The message is sent by the given user, stamped with BOMisc's current time and
' takes its text from the APP192MensagemEncerramento parameter. Any failure becomes one generic
' ApplicationException.
Imports EVTADOR.SuporteOperacoes
Imports TeldeRex

Namespace APP192
Public Class OperacoesChamadoChat

	Public Shared Sub MensagemEncerramento(codUsuario As Integer, codChamado As Integer, trans As Object)
		Try
			If BOAPPChamado.CarregaArray(
			  New FiltroAPPChamado With {.CodAppConversaCompletadaI = 0, .CodChamado = codChamado}, 1, eDatabases.Producao, trans).Count > 0 Then
				Dim msg = New BOConversaMensagem With {
					.Acao = 0,
					.Erros = 0,
					.CodChamado = codChamado,
					.CodUsuarioRemetente = codUsuario,
					.HorarioRegistro = BOMisc.DataHoraAtual(trans)
				}
				Dim pMsg As New BOParametro
				If pMsg.CarregaAK1(eParametros.APP192MensagemEncerramento) Then
					msg.Mensagem = pMsg.ValorText
				End If
				msg.Sentido = 2
				msg.Salva(trans)
			End If
		Catch ex As Exception
			Throw New ApplicationException("Problema ao avaliar a mensagem de encerramento por chat.")
		End Try
	End Sub

End Class
End Namespace
