Public Class FiltroMaterialFabricanteRemocao
#Region "Declarações"
    Public CodMaterialFabricante As Nullable(Of Integer)
    Public CodMaterialFabricanteI As Nullable(Of Integer)
    Public CodMaterialFabricanteF As Nullable(Of Integer)
    Public Datahora As Nullable(Of Date)
    Public DatahoraI As Nullable(Of Date)
    Public DatahoraF As Nullable(Of Date)
    Public Timestamp As Nullable(Of Integer)
#End Region
End Class
