''' <summary>
''' Codigo is a String with no HasValue; Nothing is its unset state.
''' </summary>
Public Class FiltroMaterialFabricante
#Region "Declarações"
    Public CodFabricante As Nullable(Of Integer)
    Public CodFabricanteI As Nullable(Of Integer)
    Public CodFabricanteF As Nullable(Of Integer)
    Public CodMaterialFabricante As Nullable(Of Integer)
    Public CodMaterialFabricanteI As Nullable(Of Integer)
    Public CodMaterialFabricanteF As Nullable(Of Integer)
    Public CodMt As Nullable(Of Integer)
    Public CodMtI As Nullable(Of Integer)
    Public CodMtF As Nullable(Of Integer)
    Public Codigo As String
    Public Timestamp As Nullable(Of Integer)
#End Region
End Class
