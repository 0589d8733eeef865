' Holds nullable fields plus a Referencia string; HorarioI and HorarioF form a pair of nullable
' times.
Namespace Torvilia
Public Class FiltroTorviliaIncidente

    Public CodTorviliaIncidente As Integer?
    Public EmailEnviado As Boolean?
    Public HorarioI As DateTime?
    Public HorarioF As DateTime?
    Public Referencia As String
    Public Tipo As Integer?

End Class
End Namespace
