Public Class FiltroHospitalRegiao
    Public CodHospital As Integer?
    Public CodHospitalI As Integer?
    Public CodHospitalF As Integer?
    Public CodHosptailRegiao As Integer?
    Public CodHosptailRegiaoI As Integer?
    Public CodHosptailRegiaoF As Integer?
    Public CodRegiao As Integer?
    Public CodRegiaoI As Integer?
    Public CodRegiaoF As Integer?
    ''' <summary>
    ''' Referencia is Boolean? here, unlike the String field of the same name in FiltroHospital.
    ''' </summary>
    Public Referencia As Boolean?
End Class
