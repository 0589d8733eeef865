Public Class FiltroJustificativaChecagemPrescricaoRemocao
#Region "Declarações"
    Public CodJcp As Nullable(Of Integer)
    Public CodJcpI As Nullable(Of Integer)
    Public CodJcpF As Nullable(Of Integer)
    Public Datahora As Nullable(Of Date)
    Public DatahoraI As Nullable(Of Date)
    Public DatahoraF As Nullable(Of Date)
    Public Timestamp As Nullable(Of Integer)
#End Region
End Class
