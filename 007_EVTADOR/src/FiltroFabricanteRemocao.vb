Public Class FiltroFabricanteRemocao
#Region "Declarações"
    Public CodFabricante As Nullable(Of Integer)
    Public CodFabricanteI As Nullable(Of Integer)
    Public CodFabricanteF As Nullable(Of Integer)
    Public Datahora As Nullable(Of Date)
    Public DatahoraI As Nullable(Of Date)
    Public DatahoraF As Nullable(Of Date)
    Public Timestamp As Nullable(Of Integer)
#End Region
End Class
