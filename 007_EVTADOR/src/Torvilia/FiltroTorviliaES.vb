' Holds two nullable codes, a Cnes string and a nullable Guid as public fields.
Namespace Torvilia
Public Class FiltroTorviliaES

    Public CodTorviliaES As Integer?
    Public CodHospital As Integer?
    Public Cnes As String
    Public IdESPortaEntrada As Guid?

End Class
End Namespace
