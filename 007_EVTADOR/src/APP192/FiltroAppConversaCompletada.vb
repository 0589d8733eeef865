' Public fields only, with no logic, holding filter values; nullable types let each number or date
' stay Nothing.
Namespace APP192
Public Class FiltroAppConversaCompletada
    Public CodAppConversaCompletada As Integer?
    Public CodChamado As Integer?
    Public DataHoraInsercaoI As DateTime?, DataHoraInsercaoF As DateTime?
    Public SemChamado As Boolean
    Public Identificador As String, FcmRegistration As String
End Class
End Namespace
