Public Class FiltroMaterialConsumoRemocao
#Region "Declarações"
    Public CodMc As Nullable(Of Integer)
    Public CodMcI As Nullable(Of Integer)
    Public CodMcF As Nullable(Of Integer)
    Public Datahora As Nullable(Of Date)
    Public DatahoraI As Nullable(Of Date)
    Public DatahoraF As Nullable(Of Date)
    Public Timestamp As Nullable(Of Integer)
#End Region
End Class
