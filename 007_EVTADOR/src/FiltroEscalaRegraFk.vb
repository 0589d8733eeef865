Imports System.Data.SqlClient

''' <summary>
''' Two code triples and a Parametro String. All of them start as Nothing.
''' </summary>
Public Class FiltroEscalaRegraFk
    Public CodEscalasRegrasFk As Integer?
    Public CodEscalasRegrasFkI As Integer?
    Public CodEscalasRegrasFkF As Integer?
    Public CodFk As Integer?
    Public CodFkI As Integer?
    Public CodFkF As Integer?
    Public Parametro As String
End Class
