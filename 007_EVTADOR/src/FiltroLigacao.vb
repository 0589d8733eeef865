Public Class FiltroLigacao
    Public Assinante As String
    Public Classificacao As Integer?
    Public ClassificacaoI As Integer?
    Public ClassificacaoF As Integer?
    Public CodBairro As Integer?
    Public CodBairroI As Integer?
    Public CodBairroF As Integer?
    Public CodChamado As Integer?
    Public CodLigacao As Integer?
    Public CodLigacaoI As Integer?
    Public CodLigacaoF As Integer?
    Public CodUsuario As Integer?
    Public CodUsuarioI As Integer?
    Public CodUsuarioF As Integer?
    Public Endereco As String
    Public HoraClassificacao As Date?
    Public HoraClassificacaoI As Date?
    Public HoraClassificacaoF As Date?
    Public HoraFim As Date?
    Public HoraFimI As Date?
    Public HoraFimF As Date?
    Public HoraInicio As Date?
    Public HoraInicioI As Date?
    Public HoraInicioF As Date?
    Public Numeral As String
    Public PrvCnn As String
    Public Ramal As String
    Public Sentido As Integer?
    Public SentidoI As Integer?
    Public SentidoF As Integer?
    Public Telefone As String
    Public TempoEspera As Single?
    Public TempoEsperaI As Single?
    Public TempoEsperaF As Single?
    Public NomeUsuario As String
    Public CodCidade As Integer?
    Public CodEstado As Integer?
    Public CodPais As Integer?
    ''' <summary>
    ''' FiltraHoraFim and SemChamado are plain Booleans defaulting to False, so they always hold a
    ''' value.
    ''' </summary>
    Public FiltraHoraFim As Boolean = False
    Public SemChamado As Boolean = False
    Public CodServico As Integer?
    ''' <summary>
    ''' Integer tops out at 2147483647, so numbers of more than ten digits do not fit, and leading
    ''' zeros are lost.
    ''' </summary>
    Public NumeroTelefoneExterno As Integer?
    Public DuracaoMinima As Integer?
End Class
