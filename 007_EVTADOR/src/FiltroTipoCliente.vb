''' <summary>
''' Plain field holder in which every field starts as Nothing, and Boolean? flags such as Pf, Pj and
''' Ativo stay unset until a caller fills them.
''' </summary>
Public Class FiltroTipoCliente
  Public CodTipoCl As Integer?
  Public CodTipoClI As Integer?
  Public CodTipoClF As Integer?
  Public Nome As String
  Public Obs As String
  Public Pf As Boolean?
  Public Pj As Boolean?
  Public DireitoEscrita As Boolean?
  Public HabilitaAbaFaturamento As Boolean?
  Public Ativo As Boolean?
  Public CodSolicitante As Integer?

End Class
