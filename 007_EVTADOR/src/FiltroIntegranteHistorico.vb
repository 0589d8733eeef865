''' <summary>
''' Holds nullable Integer and Date fields that stay Nothing until assigned, so an unset field can
''' be told apart from zero. Each field comes in three forms: plain, suffixed I, and suffixed F.
''' </summary>
Public Class FiltroIntegranteHistorico
    Public CodIH As Integer?
    Public CodIHI As Integer?
    Public CodIHF As Integer?
    Public CodEquipe As Integer?
    Public CodEquipeI As Integer?
    Public CodEquipeF As Integer?
    Public CodPessoa As Integer?
    Public CodPessoaI As Integer?
    Public CodPessoaF As Integer?
    Public CodUsuario As Integer?
    Public CodUsuarioI As Integer?
    Public CodUsuarioF As Integer?
    Public CodFP As Integer?
    Public CodFPI As Integer?
    Public CodFPF As Integer?
    Public DataHora As Date?
    Public DataHoraI As Date?
    Public DataHoraF As Date?
End Class
