' Converts between the send-method enum and its localized display text, and fills a list control
' with the three choices.
Imports SyleNia
Imports SAPHPBO
Imports SAPHPBO.Enumeradores
Imports TeldeRex

Public Class BOMetodoEnvioSmartphone
   
   ''' <summary>
   ''' oList is late-bound, so any object with an Items collection offering Clear and Add works;
   ''' existing items are removed first, and each entry's value is the enum member.
   ''' </summary>
   Public Shared Sub CarregaLista(ByRef oList As Object)
      
      oList.Items.Clear
      oList.Items.Add ( New ListItem (ML.Valor("eMetodoEnvioSmartphone_IPDireto"), eMetodoEnvioSmartphone.IPDireto ) )
      oList.Items.Add ( New ListItem (ML.Valor("eMetodoEnvioSmartphone_GCM"), eMetodoEnvioSmartphone.GCM ) )
      oList.Items.Add ( New ListItem (ML.Valor("eMetodoEnvioSmartphone_FCM"), eMetodoEnvioSmartphone.FCM ) )
            
   End Sub
   
   Public Shared Function Valor2Texto( Valor As eMetodoEnvioSmartphone) As String
      
      Select Case Valor 
         Case eMetodoEnvioSmartphone.IPDireto
            Return ML.Valor("eMetodoEnvioSmartphone_IPDireto")
       
         Case eMetodoEnvioSmartphone.GCM
            Return ML.Valor("eMetodoEnvioSmartphone_GCM")
         
         Case eMetodoEnvioSmartphone.FCM
            Return ML.Valor("eMetodoEnvioSmartphone_FCM")
			
         Case Else
            Return String.Empty
      End Select
   End Function
   
   ''' <summary>
   ''' The text must match the current ML.Valor translation exactly; text that matches no case falls
   ''' through and returns the enum's default value, zero.
   ''' </summary>
   Public Shared Function Texto2Valor( Valor As String) As eMetodoEnvioSmartphone
   
      Select Case Valor
         Case ML.Valor("eMetodoEnvioSmartphone_IPDireto")
            Return eMetodoEnvioSmartphone.IPDireto
            
         Case ML.Valor("eMetodoEnvioSmartphone_GCM")
            Return eMetodoEnvioSmartphone.GCM
         
         Case ML.Valor("eMetodoEnvioSmartphone_FCM")
            Return eMetodoEnvioSmartphone.FCM
      End Select
   End Function
 
End Class
