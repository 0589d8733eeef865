''' <summary>
''' Search filter for BOImpressaoBoletim.CarregaArray.
''' </summary>
Public Class FiltroImpressaoBoletim
    Public CodChamado As Integer?
    ''' <summary>
    ''' Blank or whitespace-only strings are skipped like Nothing; under "like" the text is sent
    ''' unchanged, so any % wildcard must be in the value itself.
    ''' </summary>
    Public CodCliente As String
    Public CodEquipeSolicitacao As Integer?
    Public CodEquipeSolicitacaoI As Integer?
    Public CodEquipeSolicitacaoF As Integer?
    Public CodImpressaoBoletim As Integer?
    Public CodImpressaoBoletimI As Integer?
    Public CodImpressaoBoletimF As Integer?
    Public CodPaciente As Integer?
    Public CodPacienteI As Integer?
    Public CodPacienteF As Integer?
    Public CodUsuarioCopiaFisica As Integer?
    Public CodUsuarioCopiaFisicaI As Integer?
    Public CodUsuarioCopiaFisicaF As Integer?
    Public CodUsuarioEmail As Integer?
    Public CodUsuarioEmailI As Integer?
    Public CodUsuarioEmailF As Integer?
    Public DatahoraCopiaFisica As Date?
    Public DatahoraCopiaFisicaI As Date?
    Public DatahoraCopiaFisicaF As Date?
    Public DatahoraDownload As Date?
    Public DatahoraDownloadI As Date?
    Public DatahoraDownloadF As Date?
    Public DatahoraEmail As Date?
    Public DatahoraEmailI As Date?
    Public DatahoraEmailF As Date?
    ''' <summary>
    ''' Set conditions combine, so DatahoraSolicitacaoI together with SolicitacaoEmail = True keeps
    ''' only rows meeting both.
    ''' </summary>
    Public DatahoraSolicitacao As Date?
    Public DatahoraSolicitacaoI As Date?
    Public DatahoraSolicitacaoF As Date?
    Public DestinatarioEmail As String
    Public DestinatarioEndereco As String
    Public Documento As String
    Public MensagemEmail As String
    Public Responsavel As String
    ''' <summary>
    ''' Because the field is nullable, False still filters, while Nothing adds no condition.
    ''' </summary>
    Public SolicitacaoCopiaFisica As Boolean?
    Public SolicitacaoDownload As Boolean?
    Public SolicitacaoEmail As Boolean?
    Public TipoPessoa As Integer?
    Public TipoPessoaI As Integer?
    Public TipoPessoaF As Integer?
End Class
