''' <summary>
''' Same shape as FiltroQuestaoGrupoServicoApoio: each field stays Nothing until set, which is
''' distinct from zero.
''' </summary>
Public Class FiltroQuestaoGrupoTipoEquipe
    Public CodQuestaoGrupo As Nullable(Of Integer)
    Public CodQuestaoGrupoI As Nullable(Of Integer)
    Public CodQuestaoGrupoF As Nullable(Of Integer)
    Public CodQuestaoGrupoTipoEquipe As Nullable(Of Integer)
    Public CodQuestaoGrupoTipoEquipeI As Nullable(Of Integer)
    Public CodQuestaoGrupoTipoEquipeF As Nullable(Of Integer)
    Public CodTipoEquipe As Nullable(Of Integer)
    Public CodTipoEquipeI As Nullable(Of Integer)
    Public CodTipoEquipeF As Nullable(Of Integer)
    Public Timestamp As Nullable(Of Integer)
End Class
