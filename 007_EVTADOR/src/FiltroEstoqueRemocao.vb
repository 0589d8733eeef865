''' <summary>
''' Same shape as the filter MontaFiltros reads, plus an Integer Timestamp.
''' </summary>
Public Class FiltroEstoqueRemocao
#Region "Declarações"
    Public CodEstoque As Nullable(Of Integer)
    Public CodEstoqueI As Nullable(Of Integer)
    Public CodEstoqueF As Nullable(Of Integer)
    Public Datahora As Nullable(Of Date)
    Public DatahoraI As Nullable(Of Date)
    Public DatahoraF As Nullable(Of Date)
    Public Timestamp As Nullable(Of Integer)
#End Region
End Class
