''' <summary>
''' Search filter for support services. Every field is nullable or a String, so Nothing can leave a
''' field unset, distinct from zero, False or empty text.
''' </summary>
Public Class FiltroServicoApoio
  Public Ativo As Boolean?
  Public CodBairro As Integer?
  Public CodBairroI As Integer?
  Public CodBairroF As Integer?
  Public CodServico As Integer?
  Public CodServicoI As Integer?
  Public CodServicoF As Integer?
  Public Endereco As String
  Public Nome As String
  Public Numeral As String
  Public Referencia As String
  Public Telefone As String
  Public MotivosChPermitidos As String
  Public Timestamp As Integer?
  Public CodPais As Integer?
  Public CodEstado As Integer?
  Public CodCidade As Integer?
  Public FiltroEquipes As Boolean?
  Public ServicosDisponiveis As String
  Public PossuiMotivoChamado As Boolean?
  Public CorR As Integer?
  Public CorRI As Integer?
  Public CorRF As Integer?
  Public CorG As Integer?
  Public CorGI As Integer?
  Public CorGF As Integer?
  Public CorB As Integer?
  Public CorBI As Integer?
  Public CorBF As Integer?
  Public TelefoneAtendimento As String
  Public CidadeVinculada As Boolean?
End Class
