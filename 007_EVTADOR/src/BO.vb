''' <summary>
''' Plain field holder with no validation. Every member starts as Nothing until the caller sets it.
''' </summary>
Public Class FiltroConsultaRegistrosConsumo
    Public CodChamado As Nullable(Of Integer)
    Public CodEquipe As Nullable(Of Integer)
    Public CodJCP As Nullable(Of Integer)
    Public Motivo As Nullable(Of Integer)
    Public Inicio As Nullable(Of Date)
    Public Fim As Nullable(Of Date)
    Public ComPendencias As Nullable(Of Boolean)
    Public ListaCodPaciente As List(Of Integer)
End Class

''' <summary>
''' String members are plain references, so they start as Nothing rather than String.Empty.
''' </summary>
Public Class FiltroQuestaoGrupo
    Public Ativo As Nullable(Of Boolean)
    Public Cid101 As Nullable(Of Boolean)
    Public Cid102 As Nullable(Of Boolean)
    Public CodQuestaoGrupo As Nullable(Of Integer)
    Public CodQuestaoGrupoI As Nullable(Of Integer)
    Public CodQuestaoGrupoF As Nullable(Of Integer)
    Public Decisoes As String
    Public Motivos As String
    Public Nome As String
    Public Ordem As Nullable(Of Integer)
    Public OrdemI As Nullable(Of Integer)
    Public OrdemF As Nullable(Of Integer)
    Public Sexo As String
    Public TipoSocorro1 As Nullable(Of Boolean)
    Public TipoSocorro2 As Nullable(Of Boolean)
    Public TiposAvaliacoes As String
    Public Timestamp As Nullable(Of Integer)
End Class
