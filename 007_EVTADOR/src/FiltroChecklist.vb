Public Class FiltroChecklist
#Region "Declarações"
    Public CodChecklist As Nullable(Of Integer)
    Public CodChecklistI As Nullable(Of Integer)
    Public CodChecklistF As Nullable(Of Integer)
    Public CodEstoque As Nullable(Of Integer)
    Public CodEstoqueI As Nullable(Of Integer)
    Public CodEstoqueF As Nullable(Of Integer)
    Public CodUsuario As Nullable(Of Integer)
    Public CodUsuarioI As Nullable(Of Integer)
    Public CodUsuarioF As Nullable(Of Integer)
    Public Datahora As Nullable(Of Date)
    Public DatahoraI As Nullable(Of Date)
    Public DatahoraF As Nullable(Of Date)
    Public Timestamp As Nullable(Of Integer)
#End Region
End Class
