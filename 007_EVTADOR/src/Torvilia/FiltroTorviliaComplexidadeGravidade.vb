' Holds two nullable integers and one nullable Guid as public fields.
Namespace Torvilia
Public Class FiltroTorviliaComplexidadeGravidade
    Public CodTorviliaComplexidadeGravidade As Integer?
    Public Gravidade As Integer?
    Public IdComplexidade As Guid?
End Class
End Namespace
