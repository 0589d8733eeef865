''' <summary>
''' Field-only holder of optional tipo-outro-evento criteria: a code triple and a name.
''' </summary>
Public Class FiltroTipoOutroEvento
  Public CodTpoe As Integer?
  Public CodTpoeI As Integer?
  Public CodTpoeF As Integer?
  Public Nome As String

End Class
