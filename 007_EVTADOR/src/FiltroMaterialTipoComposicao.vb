Public Class FiltroMaterialTipoComposicao
#Region "Declarações"
    Public CodMt As Nullable(Of Integer)
    Public CodMtI As Nullable(Of Integer)
    Public CodMtF As Nullable(Of Integer)
    Public CodMtc As Nullable(Of Integer)
    Public CodMtcI As Nullable(Of Integer)
    Public CodMtcF As Nullable(Of Integer)
    Public CodMtp As Nullable(Of Integer)
    Public CodMtpI As Nullable(Of Integer)
    Public CodMtpF As Nullable(Of Integer)
    Public CodUm As Nullable(Of Integer)
    Public CodUmI As Nullable(Of Integer)
    Public CodUmF As Nullable(Of Integer)
    ''' <summary>
    ''' Quantidade is Integer here, unlike the Decimal quantities in the other filters, so
    ''' fractional amounts cannot be set.
    ''' </summary>
    Public Quantidade As Nullable(Of Integer)
    Public QuantidadeI As Nullable(Of Integer)
    Public QuantidadeF As Nullable(Of Integer)
    Public Timestamp As Nullable(Of Integer)
#End Region
End Class
