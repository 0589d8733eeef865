' Carries two nullable integer triples, a Nome string, and HospitalIsNull, a nullable Boolean
' whose unset state Nothing differs from False.
Imports System.Data.SqlClient

Public Class FiltroEquipamentoHospital
    Public CodEqHosp As Integer?
    Public CodEqHospI As Integer?
    Public CodEqHospF As Integer?
    Public CodHospital As Integer?
    Public CodHospitalI As Integer?
    Public CodHospitalF As Integer?
    Public Nome As String
    Public HospitalIsNull As Nullable(Of Boolean)
End Class
