''' <summary>
''' Plain field holder of five fields, all starting as Nothing.
''' </summary>
Public Class FiltroTipoOrcamento
  Public Ativo As Boolean?
  Public CodOrcamento As Integer?
  Public CodOrcamentoI As Integer?
  Public CodOrcamentoF As Integer?
  Public Nome As String

End Class
