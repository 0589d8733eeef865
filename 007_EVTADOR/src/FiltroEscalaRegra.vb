' Carries one nullable integer triple; the other members are single, mostly Strings plus three
' nullable Booleans.
Imports System.Data.SqlClient

Public Class FiltroEscalaRegra
    Public Acao As String
    ''' <summary>
    ''' Ativo, InvertePeso and Requerido are nullable, so each can be True, False or unset. Operador
    ''' and TipoDeDados are plain text with no type-level limit on their values.
    ''' </summary>
    Public Ativo As Nullable(Of Boolean)
    Public Classe As String
    Public CodEscalasRegras As Integer?
    Public CodEscalasRegrasI As Integer?
    Public CodEscalasRegrasF As Integer?
    Public Descricao As String
    Public DescricaoAcao As String
    Public InvertePeso As Nullable(Of Boolean)
    Public Modulo As String
    Public Operador As String
    Public Parametro As String
    Public Requerido As Nullable(Of Boolean)
    Public TipoDeDados As String
    Public TipoDeRegra As String
    Public TipoRelacionamento As String
    Public Unidadevalor As String
End Class
