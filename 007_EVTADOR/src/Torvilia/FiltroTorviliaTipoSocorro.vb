' Holds two nullable integer codes and three nullable Guid identifiers as public fields.
Namespace Torvilia
Public Class FiltroTorviliaTipoSocorro
    Public CodTorviliaTipoSocorro As Integer?
    Public CodTS As Integer?
    Public IdEspecialidade As Guid?
    Public IdHabilitacao As Guid?
    Public IdHabilitacaoGrupo As Guid?
End Class
End Namespace
