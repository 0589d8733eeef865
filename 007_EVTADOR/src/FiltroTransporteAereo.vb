''' <summary>
''' Field-only holder of optional transporte aéreo criteria: active flag, code triple, name,
''' telephone.
''' </summary>
Public Class FiltroTransporteAereo
  Public Ativo As Boolean?
  Public CodTranspAereo As Integer?
  Public CodTranspAereoI As Integer?
  Public CodTranspAereoF As Integer?
  Public Nome As String
  Public Telefone As String

End Class
