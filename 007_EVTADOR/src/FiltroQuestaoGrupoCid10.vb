''' <summary>
''' Search filter for BOQuestaoGrupoCid10.CarregaArray.
''' </summary>
Public Class FiltroQuestaoGrupoCid10
    Public CodCid10 As Integer?
    Public CodCid10I As Integer?
    Public CodCid10F As Integer?
    Public CodQuestaoGrupo As Integer?
    Public CodQuestaoGrupoI As Integer?
    Public CodQuestaoGrupoF As Integer?
    Public CodQuestaoGrupoCid10 As Integer?
    Public CodQuestaoGrupoCid10I As Integer?
    Public CodQuestaoGrupoCid10F As Integer?
    Public Decisao As Integer?
    Public DecisaoI As Integer?
    Public DecisaoF As Integer?
End Class
