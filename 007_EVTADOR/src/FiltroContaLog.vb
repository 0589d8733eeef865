Imports System.Data.SqlClient

Public Class FiltroContaLog
    ''' <summary>
    ''' Acao is an Integer here, while FiltroEscalaRegra holds Acao as a String.
    ''' </summary>
    Public Acao As Integer?
    Public AcaoI As Integer?
    Public AcaoF As Integer?
    Public CodConta As Integer?
    Public CodContaI As Integer?
    Public CodContaF As Integer?
    Public CodContaLog As Integer?
    Public CodContaLogI As Integer?
    Public CodContaLogF As Integer?
    Public CodUsuario As Integer?
    Public CodUsuarioI As Integer?
    Public CodUsuarioF As Integer?
    Public Data As Date?
    Public DataI As Date?
    Public DataF As Date?

End Class
