Namespace APP192
''' <summary>
''' Criteria for BOAPPChamado.CarregaArray. MensagemEncerramento combines CodAppConversaCompletadaI
''' = 0 with CodChamado to find chat-backed calls.
''' </summary>
Public Class FiltroAPPChamado
	''' <summary>
	''' Each integer criterion is Nullable, so Nothing stays distinct from zero, which the summary's
	''' CodAppConversaCompletadaI = 0 case needs.
	''' </summary>
	Public CodChamado As Nullable(Of Integer)
	Public CodChamadoI As Nullable(Of Integer)
	Public CodChamadoF As Nullable(Of Integer)
	Public CodAppChamado As Nullable(Of Integer)
	Public CodAppChamadoI As Nullable(Of Integer)
	Public CodAppChamadoF As Nullable(Of Integer)
	Public CodAppLigacaoCompletada As Nullable(Of Integer)
	Public CodAppLigacaoCompletadaI As Nullable(Of Integer)
	Public CodAppLigacaoCompletadaF As Nullable(Of Integer)
	Public CodAppConversaCompletada As Nullable(Of Integer)
	Public CodAppConversaCompletadaI As Nullable(Of Integer)
	Public CodAppConversaCompletadaF As Nullable(Of Integer)
	Public Identificador As String
	''' <summary>
	''' Nullable, so Nothing, True and False are three distinct states.
	''' </summary>
	Public ChamadoAberto As Nullable(Of Boolean)
	''' <summary>
	''' Plain Boolean, so this and the next field default to False and have no unset state.
	''' </summary>
	Public NotificacaoDeMidiaPendente As Boolean
	Public NotificacaoDeMidiaAutorizada As Boolean
End Class
End Namespace
