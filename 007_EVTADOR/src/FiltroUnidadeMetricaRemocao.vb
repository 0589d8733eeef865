''' <summary>
''' Every criterion is nullable, so each one can be left unset.
''' </summary>
Public Class FiltroUnidadeMetricaRemocao
    Public CodUm As Nullable(Of Integer)
    Public CodUmI As Nullable(Of Integer)
    Public CodUmF As Nullable(Of Integer)
    Public Datahora As Nullable(Of Date)
    Public DatahoraI As Nullable(Of Date)
    Public DatahoraF As Nullable(Of Date)
    Public Timestamp As Nullable(Of Integer)
End Class
