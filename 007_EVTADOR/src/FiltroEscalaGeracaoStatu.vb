' Carries one nullable integer triple and a Descricao string, all Nothing until set.
Imports System.Data.SqlClient

Public Class FiltroEscalaGeracaoStatu
    Public CodStatusGeracao As Integer?
    Public CodStatusGeracaoI As Integer?
    Public CodStatusGeracaoF As Integer?
    Public Descricao As String
End Class
