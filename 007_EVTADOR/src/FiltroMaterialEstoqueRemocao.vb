Public Class FiltroMaterialEstoqueRemocao
#Region "Declarações"
    Public CodMaterialEstoque As Nullable(Of Integer)
    Public CodMaterialEstoqueI As Nullable(Of Integer)
    Public CodMaterialEstoqueF As Nullable(Of Integer)
    Public Datahora As Nullable(Of Date)
    Public DatahoraI As Nullable(Of Date)
    Public DatahoraF As Nullable(Of Date)
    Public Timestamp As Nullable(Of Integer)
#End Region
End Class
