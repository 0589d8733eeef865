''' <summary>
''' Every field is nullable or a String, so an unset criterion stays Nothing and can be told apart
''' from zero or False. The IsNull fields are three-state for the same reason.
''' </summary>
Public Class FiltroHospitalPreferencia
    Public CodRegiao As Integer?
    Public CodRegiaoI As Integer?
    Public CodRegiaoF As Integer?
    Public CodHospitalPreferencia As Integer?
    Public CodHospitalPreferenciaI As Integer?
    Public CodHospitalPreferenciaF As Integer?
    Public CodEspecialidade As Integer?
    Public CodEspecialidadeI As Integer?
    Public CodEspecialidadeF As Integer?
    Public CodHospital As Integer?
    Public CodHospitalI As Integer?
    Public CodHospitalF As Integer?
    Public Ordem As Integer?
    Public CodCidade As Integer?
    Public CodCidadeI As Integer?
    Public CodCidadeF As Integer?
    Public CodTipoSocorro As Integer?
    Public CodTipoSocorroI As Integer?
    Public CodTipoSocorroF As Integer?
    Public CodSingular As Integer?
    Public CodSingularI As Integer?
    Public CodSingularF As Integer?
    Public EquipamentoHospital As String
    Public TipoHospital As Integer?
    Public CodHospitalOrigem As Integer?
    Public CodHospitalOrigemI As Integer?
    Public CodHospitalOrigemF As Integer?

    Public EspecialidadeIsNull As Boolean?
    Public RegiaoIsNull As Boolean?
    Public CidadeIsNull As Boolean?
    Public TipoSocorroIsNull As Boolean?
    Public SingularIsNull As Boolean?
    Public EquipamentoHospitalIsNull As Boolean?
    Public TipoHospitalIsNull As Boolean?
    Public CodHospitalOrigemIsNull As Boolean?
End Class
