''' <summary>
''' Ativo is Boolean?, so Nothing is a third state beside True and False.
''' </summary>
Public Class FiltroProcedimentoTipo
    Public Ativo As Boolean?
    Public CodProcedimentoTipo As Integer?
    Public CodProcedimentoTipoI As Integer?
    Public CodProcedimentoTipoF As Integer?
    Public Nome As String
    Public Timestamp As Integer?
End Class
