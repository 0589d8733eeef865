Imports System.Data.SqlClient

''' <summary>
''' Nullable(Of ...) is the same type as the ? form; Ativo and EmRegiaoExistente can be Nothing,
''' True or False.
''' </summary>
Public Class FiltroEstado
    Public Ativo As Nullable(Of Boolean)
    Public CodEstado As Nullable(Of Integer)
    Public CodEstadoI As Nullable(Of Integer)
    Public CodEstadoF As Nullable(Of Integer)
    Public CodPais As Nullable(Of Integer)
    Public CodPaisI As Nullable(Of Integer)
    Public CodPaisF As Nullable(Of Integer)
    Public Nome As String
    Public Uf As String
    Public EmRegiaoExistente As Nullable(Of Boolean)
    Public CodPessoa As Nullable(Of Integer)
End Class
