''' <summary>
''' Plain field holder whose fields are all nullable or String, so each starts as Nothing; the
''' CargaMax group is Single?, so its three fields can carry fractions.
''' </summary>
Public Class FiltroSetupAeronave
  Public Ativo As Boolean?
  Public CargaMax As Single?
  Public CargaMaxI As Single?
  Public CargaMaxF As Single?
  Public CodNave As Integer?
  Public CodNaveI As Integer?
  Public CodNaveF As Integer?
  Public CodSetup As Integer?
  Public CodSetupI As Integer?
  Public CodSetupF As Integer?
  Public Lotacao As Integer?
  Public LotacaoI As Integer?
  Public LotacaoF As Integer?
  Public Nome As String
  Public COD_TRANS_AEREO As Integer?
End Class
