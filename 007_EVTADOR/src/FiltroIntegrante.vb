Public Class FiltroIntegrante
    Public CodEquipe As Integer?
    Public CodEquipeI As Integer?
    Public CodEquipeF As Integer?
    Public CodIntegrante As Integer?
    Public CodIntegranteI As Integer?
    Public CodIntegranteF As Integer?
    Public CodPessoa As Integer?
    Public CodPessoaI As Integer?
    Public CodPessoaF As Integer?
    Public CodUsuario As Integer?
    Public CodUsuarioI As Integer?
    Public CodUsuarioF As Integer?
    Public DataHora As Date?
    Public DataHoraI As Date?
    Public DataHoraF As Date?
    Public Configuracao As String
End Class
