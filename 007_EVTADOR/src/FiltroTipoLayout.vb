''' <summary>
''' Plain field holder whose UltimaAlteracao triple holds nullable Date values.
''' </summary>
Public Class FiltroTipoLayout
  Public Ativo As Boolean?
  Public Cod As Integer?
  Public CodI As Integer?
  Public CodF As Integer?
  Public Nome As String
  Public UltimaAlteracao As Date?
  Public UltimaAlteracaoI As Date?
  Public UltimaAlteracaoF As Date?

End Class
