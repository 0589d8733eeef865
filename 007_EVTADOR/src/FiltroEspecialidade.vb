Imports System.Data.SqlClient

''' <summary>
''' One code triple and a Nome String. A new instance sets no criterion.
''' </summary>
Public Class FiltroEspecialidade
    Public CodEspecialidade As Integer?
    Public CodEspecialidadeI As Integer?
    Public CodEspecialidadeF As Integer?
    Public Nome As String
End Class
