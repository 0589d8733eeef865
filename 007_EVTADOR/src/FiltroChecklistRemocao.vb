Public Class FiltroChecklistRemocao
#Region "Declarações"
    Public CodChecklist As Nullable(Of Integer)
    Public CodChecklistI As Nullable(Of Integer)
    Public CodChecklistF As Nullable(Of Integer)
    Public Datahora As Nullable(Of Date)
    Public DatahoraI As Nullable(Of Date)
    Public DatahoraF As Nullable(Of Date)
    Public Timestamp As Nullable(Of Integer)
#End Region
End Class
