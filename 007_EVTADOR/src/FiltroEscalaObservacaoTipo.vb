' Carries one nullable integer triple and two Strings, Descricao and Severidade.
Imports System.Data.SqlClient

Public Class FiltroEscalaObservacaoTipo
    Public CodObservacaoTipo As Integer?
    Public CodObservacaoTipoI As Integer?
    Public CodObservacaoTipoF As Integer?
    Public Descricao As String
    Public Severidade As String
End Class
