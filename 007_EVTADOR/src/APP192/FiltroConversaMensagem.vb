Namespace APP192
Public Class FiltroConversaMensagem
    Public CodConversaMensagem As Integer?
    Public CodChamado As Integer?
    Public Sentido As Integer?, SentidoI As Integer?, SentidoF As Integer?

    Public HorarioRegistro As DateTime?, HorarioRegistroI As DateTime?, HorarioRegistroF As DateTime?
    ''' <summary>
    ''' The enviada, recebida and lida groups each add a Boolean? Nula field alongside their
    ''' DateTime? values.
    ''' </summary>
    Public HorarioEnviadaNula As Boolean?, HorarioEnviada As DateTime?, HorarioEnviadaI As DateTime?, HorarioEnviadaF As DateTime?
    Public HorarioRecebidaNula As Boolean?, HorarioRecebida As DateTime?, HorarioRecebidaI As DateTime?, HorarioRecebidaF As DateTime?
    Public HorarioLidaNula As Boolean?, HorarioLida As DateTime?, HorarioLidaI As DateTime?, HorarioLidaF As DateTime?

    Public CodUsuarioLeitor As Integer?, CodUsuarioLeitorI As Integer?, CodUsuarioLeitorF As Integer?
    Public CodUsuarioRemetente As Integer?, CodUsuarioRemetenteI As Integer?, CodUsuarioRemetenteF As Integer?

    Public Acao As Integer?, AcaoI As Integer?, AcaoF As Integer?
    Public Erros As Integer?, ErrosI As Integer?, ErrosF As Integer?
    Public Timestamp As Integer?
End Class
End Namespace
