''' <summary>
''' Holds two Integer? triples, a Nome string and a single CodChamado, all starting as Nothing.
''' </summary>
Public Class FiltroInfoEquipeEquipamento
    Public CodDecisao As Integer?
    Public CodDecisaoI As Integer?
    Public CodDecisaoF As Integer?
    Public CodInfoEqEquipo As Integer?
    Public CodInfoEqEquipoI As Integer?
    Public CodInfoEqEquipoF As Integer?
    Public Nome As String
    Public CodChamado As Integer?
End Class
