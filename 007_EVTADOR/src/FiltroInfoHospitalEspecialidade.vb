Public Class FiltroInfoHospitalEspecialidade
    Public CodHospEspecialidade As Integer?
    Public CodInfoHospEspec As Integer?
    Public CodResponsavel As Integer?
    Public Datahora As Date?
    Public DatahoraI As Date?
    Public DatahoraF As Date?
    Public Leitos As Integer?
    Public LeitosI As Integer?
    Public LeitosF As Integer?
    Public Situacao As Integer?
    Public SituacaoI As Integer?
    Public SituacaoF As Integer?
    Public VagaEmergencia As Integer?
    Public VagaEmergenciaI As Integer?
    Public VagaEmergenciaF As Integer?
End Class
