' Holds two nullable integer codes and three nullable Guid identifiers as public fields.
Namespace Torvilia
Public Class FiltroTorviliaCid10
    Public CodTorviliaCid10 As Integer?
    Public CodCid10 As Integer?
    Public IdEspecialidade As Guid?
    Public IdHabilitacao As Guid?
    Public IdHabilitacaoGrupo As Guid?
End Class
End Namespace
