' Holds a nullable code, Motivo and flag, plus a Procedimento string, as public fields.
Namespace Torvilia
Public Class FiltroTorviliaProcedimento

    Public CodTorviliaProcedimento As Integer?
    Public Procedimento As String
    Public Motivo As Integer?
    Public EquipeMedicalizada As Boolean?

End Class
End Namespace
