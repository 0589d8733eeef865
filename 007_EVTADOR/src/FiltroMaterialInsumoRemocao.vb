Public Class FiltroMaterialInsumoRemocao
#Region "Declarações"
    Public CodMi As Nullable(Of Integer)
    Public CodMiI As Nullable(Of Integer)
    Public CodMiF As Nullable(Of Integer)
    Public Datahora As Nullable(Of Date)
    Public DatahoraI As Nullable(Of Date)
    Public DatahoraF As Nullable(Of Date)
    Public Timestamp As Nullable(Of Integer)
#End Region
End Class
