' A plain data holder of nullable integer codes and a nullable Sinonimo flag, each of which can
' stay Nothing.
Namespace Torvilia
Public Class FiltroTorviliaBairro

    Public CodTorviliaBairro As Integer?
    Public CodBairro As Integer?
    Public CodCidade As Integer?
    Public Bairro As Integer?
    Public Sinonimo As Boolean?

End Class
End Namespace
