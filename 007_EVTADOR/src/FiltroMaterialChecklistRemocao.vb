Public Class FiltroMaterialChecklistRemocao
#Region "Declarações"
    Public CodMaterialChecklist As Nullable(Of Integer)
    Public CodMaterialChecklistI As Nullable(Of Integer)
    Public CodMaterialChecklistF As Nullable(Of Integer)
    Public Datahora As Nullable(Of Date)
    Public DatahoraI As Nullable(Of Date)
    Public DatahoraF As Nullable(Of Date)
    Public Timestamp As Nullable(Of Integer)
#End Region
End Class
