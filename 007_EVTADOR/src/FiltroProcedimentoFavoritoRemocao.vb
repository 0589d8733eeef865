''' <summary>
''' Has the same shape as the other removal classes here, but its date fields are declared Date?
''' rather than DateTime?. In Visual Basic these are the same type, so the fields behave
''' identically.
''' </summary>
Public Class FiltroProcedimentoFavoritoRemocao
    Public CodProcedimentoFavorito As Integer?
    Public CodProcedimentoFavoritoI As Integer?
    Public CodProcedimentoFavoritoF As Integer?
    Public Datahora As Date?
    Public DatahoraI As Date?
    Public DatahoraF As Date?
    Public Timestamp As Integer?
End Class
