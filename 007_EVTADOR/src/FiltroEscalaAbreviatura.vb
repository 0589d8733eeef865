' Carries one nullable integer triple, two Strings, and TurnoPlantao, a nullable Boolean that
' keeps unset apart from False.
Imports System.Data.SqlClient

Public Class FiltroEscalaAbreviatura
    Public Abreviatura As String
    Public CodEab As Integer?
    Public CodEabI As Integer?
    Public CodEabF As Integer?
    Public Nome As String
    Public TurnoPlantao As Nullable(Of Boolean)
End Class
