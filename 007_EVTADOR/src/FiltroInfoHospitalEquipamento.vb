Public Class FiltroInfoHospitalEquipamento
    ''' <summary>
    ''' The three code fields are exact-only. Only Datahora and Situacao have ranges.
    ''' </summary>
    Public CodEqHosp As Integer?
    Public CodInfoHospEq As Integer?
    Public CodResponsavel As Integer?
    Public Datahora As Date?
    Public DatahoraI As Date?
    Public DatahoraF As Date?
    Public Situacao As Integer?
    Public SituacaoI As Integer?
    Public SituacaoF As Integer?
End Class
