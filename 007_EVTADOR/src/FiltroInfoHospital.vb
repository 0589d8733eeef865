Public Class FiltroInfoHospital
    Public CodHospital As Integer?
    Public CodHospitalI As Integer?
    Public CodHospitalF As Integer?
    Public CodInfoHospital As Integer?
    Public CodInfoHospitalI As Integer?
    Public CodInfoHospitalF As Integer?
    Public CodResponsavel As Integer?
    Public CodResponsavelI As Integer?
    Public CodResponsavelF As Integer?
    Public DataHora As Date?
    Public DataHoraI As Date?
    Public DataHoraF As Date?
    Public Situacao As Integer?
    Public SituacaoI As Integer?
    Public SituacaoF As Integer?
    Public Validade As Date?
    Public ValidadeI As Date?
    Public ValidadeF As Date?
    Public Restricao As String
    Public NomeResponsavel As String
    ''' <summary>
    ''' Plain Boolean defaulting to False, so unlike the nullable criteria it always has a value and
    ''' cannot be left unset.
    ''' </summary>
    Public ApenasUltimos As Boolean = False
End Class
