''' <summary>
''' Search filter for BOAvaliacao.CarregaArray. Timestamp keeps rows whose TSTAMP is greater.
''' </summary>
Public Class FiltroAvaliacao
    ''' <summary>
    ''' Fields left Nothing add no condition, and every set field narrows the result, since
    ''' CarregaDT joins its conditions with AND.
    ''' </summary>
    Public CodAvaliacao As Integer?
    ''' <summary>
    ''' CodAvaliacaoI = 10 with CodAvaliacaoF = 20 gives &gt;= 10 AND &lt;= 20, both ends included.
    ''' </summary>
    Public CodAvaliacaoI As Integer?
    Public CodAvaliacaoF As Integer?
    Public CodChamado As Integer?
    Public CodEquipe As Integer?
    Public CodEquipeI As Integer?
    Public CodEquipeF As Integer?
    Public CodPaciente As Integer?
    Public CodPacienteI As Integer?
    Public CodPacienteF As Integer?
    Public CodUsuario As Integer?
    Public CodUsuarioI As Integer?
    Public CodUsuarioF As Integer?
    Public Datahora As Date?
    Public DatahoraI As Date?
    Public DatahoraF As Date?
    Public Timestamp As Integer?
    Public Tipo As Integer?
    Public TipoI As Integer?
    Public TipoF As Integer?
End Class
