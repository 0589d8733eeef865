Public Class FiltroInfoEquipe
    Public Base As String
    Public CodDecisao As Integer?
    Public CodDecisaoI As Integer?
    Public CodDecisaoF As Integer?
    Public CodInfoEquipe As Integer?
    Public CodInfoEquipeI As Integer?
    Public CodInfoEquipeF As Integer?
    Public Equipe As String
    Public Funcao As String
    Public NomePessoa As String
    Public Placa As String
    Public CodPaciente As Integer?
    Public CodChamado As Integer?
    Public CodUsuario As Integer?
    Public CodUsuarioI As Integer?
    Public CodUsuarioF As Integer?
    Public DataHora As Date?
    Public DataHoraI As Date?
    Public DataHoraF As Date?
    Public NumRegistro As String
    Public OrgaoEmissor As String
End Class
