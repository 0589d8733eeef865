Imports System.Data.SqlClient

Public Class FiltroEscalaGeracao
    ''' <summary>
    ''' AnoMes is a full Date, so any value set here also carries a day and a time of day.
    ''' </summary>
    Public AnoMes As Date?
    Public AnoMesI As Date?
    Public AnoMesF As Date?
    Public CodEscalasGeracao As Integer?
    Public CodEscalasGeracaoI As Integer?
    Public CodEscalasGeracaoF As Integer?
    Public CodStatusGeracao As Integer?
    Public CodStatusGeracaoI As Integer?
    Public CodStatusGeracaoF As Integer?
    Public CodUsuarioResponsavel As Integer?
    Public CodUsuarioResponsavelI As Integer?
    Public CodUsuarioResponsavelF As Integer?
    Public DataCriacao As Date?
    Public DataCriacaoI As Date?
    Public DataCriacaoF As Date?
    Public Descricao As String
End Class
