''' <summary>
''' Plain field holder whose fields all start as Nothing; CodExterno is a String, while the Cod
''' fields are nullable integers.
''' </summary>
Public Class FiltroSingular
  Public CodExterno As String
  Public CodSingular As Integer?
  Public CodSingularI As Integer?
  Public CodSingularF As Integer?
  Public Nome As String
  Public Ativo As Boolean?
  Public CodUnidade As Integer?
  Public CodUnidadeI As Integer?
  Public CodUnidadeF As Integer?

End Class
