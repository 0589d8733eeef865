Public Class FiltroFechamentoConsumoRemocao
#Region "Declarações"
    Public CodFechamentoConsumo As Nullable(Of Integer)
    Public CodFechamentoConsumoI As Nullable(Of Integer)
    Public CodFechamentoConsumoF As Nullable(Of Integer)
    Public Datahora As Nullable(Of Date)
    Public DatahoraI As Nullable(Of Date)
    Public DatahoraF As Nullable(Of Date)
    Public Timestamp As Nullable(Of Integer)
#End Region
End Class
