Public Class FiltroMaterialTipoComposicaoRemocao
#Region "Declarações"
    Public CodMtc As Nullable(Of Integer)
    Public CodMtcI As Nullable(Of Integer)
    Public CodMtcF As Nullable(Of Integer)
    Public Datahora As Nullable(Of Date)
    Public DatahoraI As Nullable(Of Date)
    Public DatahoraF As Nullable(Of Date)
    Public Timestamp As Nullable(Of Integer)
#End Region
End Class
