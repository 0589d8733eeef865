''' <summary>
''' Plain holder of optional criteria as public fields, each Nothing until set.
''' </summary>
Public Class FiltroServicoApoioCidade

    Public CodServicoApoioCidade As Nullable(Of Integer)
    Public CodServico As Nullable(Of Integer)
    Public CodCidade As Nullable(Of Integer)
    Public Timestamp As Nullable(Of Integer)
    Public CidadeAtiva As Nullable(Of Boolean)

End Class
