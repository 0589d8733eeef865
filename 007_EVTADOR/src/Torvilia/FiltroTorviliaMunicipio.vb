' Holds nullable integer codes and a nullable Sinonimo flag, each of which can be Nothing on its
' own.
Namespace Torvilia
Public Class FiltroTorviliaMunicipio

    Public CodTorviliaMunicipio As Integer?
    Public CodCidade As Integer?
    Public CodEstado As Integer?
    Public CodLocalidade As Integer?
    Public Municipio As Integer?
    Public Sinonimo As Boolean?

End Class
End Namespace
