''' <summary>
''' The Quantidade fields are Decimal, unlike the Integer Quantidade in
''' FiltroMaterialTipoComposicao.
''' </summary>
Public Class FiltroMaterialInsumo
#Region "Declarações"
    Public CodMi As Nullable(Of Integer)
    Public CodMiI As Nullable(Of Integer)
    Public CodMiF As Nullable(Of Integer)
    Public CodMt As Nullable(Of Integer)
    Public CodMtI As Nullable(Of Integer)
    Public CodMtF As Nullable(Of Integer)
    Public CodMtInsumo As Nullable(Of Integer)
    Public CodMtInsumoI As Nullable(Of Integer)
    Public CodMtInsumoF As Nullable(Of Integer)
    Public CodUm As Nullable(Of Integer)
    Public CodUmI As Nullable(Of Integer)
    Public CodUmF As Nullable(Of Integer)
    Public Quantidade As Nullable(Of Decimal)
    Public QuantidadeI As Nullable(Of Decimal)
    Public QuantidadeF As Nullable(Of Decimal)
    Public Timestamp As Nullable(Of Integer)
#End Region
End Class
