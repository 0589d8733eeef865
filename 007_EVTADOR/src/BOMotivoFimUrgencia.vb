' Maps an urgency-end reason to localized text; a reason with no case falls back to the enum
' member's name via ToString.
Imports TeldeRex

Public Class BOMotivoFimUrgencia
   
   Public Shared Function Valor2Texto( Motivo As eMotivoFimUrgencia) As String
      
      Select Case Motivo
      Case eMotivoFimUrgencia.ContatoEquipe
         Return ML.Valor("eMotivoFimUrgencia_ContatoEquipe")
      Case eMotivoFimUrgencia.Indefinido
         Return ML.Valor("eMotivoFimUrgencia_Indefinido")
      Case eMotivoFimUrgencia.NovoEventoUrgencia
         Return ML.Valor("eMotivoFimUrgencia_NovoEventoUrgencia")
      Case Else
         Return Motivo.ToString
      End Select
   
   End Function
   
End Class
