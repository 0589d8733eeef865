''' <summary>
''' Search filter for BOQuestaoGrupoTipoSocorro.CarregaArray.
''' </summary>
Public Class FiltroQuestaoGrupoTipoSocorro
    Public CodQuestaoGrupo As Integer?
    Public CodQuestaoGrupoI As Integer?
    Public CodQuestaoGrupoF As Integer?
    Public CodQuestaoGrupoTipoSocorro As Integer?
    Public CodQuestaoGrupoTipoSocorroI As Integer?
    Public CodQuestaoGrupoTipoSocorroF As Integer?
    Public CodTs As Integer?
    Public CodTsI As Integer?
    Public CodTsF As Integer?
    Public Decisao As Integer?
    Public DecisaoI As Integer?
    Public DecisaoF As Integer?
End Class
