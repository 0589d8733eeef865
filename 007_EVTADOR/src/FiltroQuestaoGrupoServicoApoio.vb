''' <summary>
''' Every criterion is Nullable, so a field left unset can be told apart from a filter value of
''' zero.
''' </summary>
Public Class FiltroQuestaoGrupoServicoApoio
    Public CodQuestaoGrupo As Nullable(Of Integer)
    Public CodQuestaoGrupoI As Nullable(Of Integer)
    Public CodQuestaoGrupoF As Nullable(Of Integer)
    Public CodQuestaoGrupoServicoApoio As Nullable(Of Integer)
    Public CodQuestaoGrupoServicoApoioI As Nullable(Of Integer)
    Public CodQuestaoGrupoServicoApoioF As Nullable(Of Integer)
    Public CodServico As Nullable(Of Integer)
    Public CodServicoI As Nullable(Of Integer)
    Public CodServicoF As Nullable(Of Integer)
    Public Timestamp As Nullable(Of Integer)
End Class
