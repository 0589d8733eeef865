''' <summary>
''' Search filter. CodUnidade is a String, separate from the Integer? Cod fields.
''' </summary>
Public Class FiltroUnidade
  Public Ativo As Boolean?
  Public Cod As Integer?
  Public CodI As Integer?
  Public CodF As Integer?
  Public CodTipoLayout As Integer?
  Public CodTipoLayoutI As Integer?
  Public CodTipoLayoutF As Integer?
  Public CodUnidade As String
  Public Nome As String
  Public UltimaAlteracao As Date?
  Public UltimaAlteracaoI As Date?
  Public UltimaAlteracaoF As Date?
End Class
