Imports System.Data.SqlClient

''' <summary>
''' Holds only public fields; each nullable Integer field lets Nothing stand apart from zero.
''' </summary>
Public Class FiltroEquipamentoEquipe
    Public CodEqEq As Integer?
    Public CodEqEqI As Integer?
    Public CodEqEqF As Integer?
    Public CodEquipe As Integer?
    Public CodEquipeI As Integer?
    Public CodEquipeF As Integer?
    Public Identificador As String
    Public Nome As String
    Public Situacao As Integer?
    Public SituacaoI As Integer?
    Public SituacaoF As Integer?
End Class
