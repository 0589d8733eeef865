''' <summary>
''' Plain field holder whose nullable flags and codes all start as Nothing, so a caller fills in
''' only what it needs.
''' </summary>
Public Class FiltroTipoEquipe
  Public Ambulatorial As Boolean?
  Public Apoio As Boolean?
  Public Ativo As Boolean?
  Public CodTipoEquipe As Integer?
  Public CodTipoEquipeI As Integer?
  Public CodTipoEquipeF As Integer?
  Public Medicalizada As Boolean?
  Public Nome As String
  Public Timestamp As Integer?

End Class
