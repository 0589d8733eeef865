Public Class FiltroHospitalEspecialidade
    Public CodEspecialidade As Integer?
    Public CodEspecialidadeI As Integer?
    Public CodEspecialidadeF As Integer?
    Public CodHospEspecialidade As Integer?
    Public CodHospEspecialidadeI As Integer?
    Public CodHospEspecialidadeF As Integer?
    Public CodHospital As Integer?
    Public CodHospitalI As Integer?
    Public CodHospitalF As Integer?
    ''' <summary>
    ''' Boolean? holds three states, so Nothing stays distinct from False here.
    ''' </summary>
    Public Eh24hs As Boolean?
End Class
