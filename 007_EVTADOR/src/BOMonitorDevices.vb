' Defines the health levels used for device monitoring, shared monitoring switches and validity
' periods, and a serializable status record for each team. BOMonitorEquipe stores one team's
' device and GPS levels plus timestamps. Its ToString reads the shared switches in
' BOMonitorDevices to decide which lines to print, so changing those flags changes the text of
' every instance at once.
Imports System.Text

<Serializable()> _
Public Class BOMonitorDevices
   
   ''' <summary>
   ''' Indefinido is 0, so a newly created BOMonitorEquipe reports Indefinido for each status until
   ''' it is assigned.
   ''' </summary>
   Enum eSituacaoDevice
      Indefinido = 0
      Ok = 1
      Advertencia = 2
      Critico = 3
      Nenhum = 4
   End Enum    

   ''' <summary>
   ''' These Public Shared fields hold one value for the whole process rather than one per instance,
   ''' and any code can reassign them.
   ''' </summary>
   Public Shared ValidadePingMinutos As Integer = 10
   Public Shared ValidadeGPSMinutos As Integer = 30
   Public Shared ValidadeEventoSAPHMovel As Integer = 30
   Public Shared MonitorarComunicacaoDevices As Boolean = False
   Public Shared MonitorarGPSEquipe As Boolean = False
   Public Shared MonitorarGPSVeiculo As Boolean = False

End Class


''' <summary>
''' XmlInclude lets XmlSerializer accept BOMonitorEquipeDetalhes objects where a BOMonitorEquipe is
''' declared.
''' </summary>
<Serializable(), Xml.Serialization.XmlInclude(GetType(BOMonitorEquipeDetalhes))> _
Public Class BOMonitorEquipe
   
   Private _CodEquipe As Integer  
   Private _SituacaoDevice As BOMonitorDevices.eSituacaoDevice
   Private _SituacaoGPSEquipe As BOMonitorDevices.eSituacaoDevice
   Private _SituacaoGPSVeiculo As BOMonitorDevices.eSituacaoDevice
   Private _PartidaEquipe As DateTime?
   Private _NoDestino As DateTime?
   Private _ChegadaLocal As DateTime?
   Private _Horario As DateTime?


   Public Property CodEquipe As Integer 
      Get
         Return _CodEquipe
      End Get
      Set
         _CodEquipe = Value
      End Set
   End Property
   
   Public Property SituacaoDevice As BOMonitorDevices.eSituacaoDevice
      Get
         Return _SituacaoDevice
      End Get
      Set
         _SituacaoDevice = Value
      End Set
   End Property   
   
   Public Property SituacaoGPSEquipe As BOMonitorDevices.eSituacaoDevice
      Get
         Return _SituacaoGPSEquipe
      End Get
      Set
         _SituacaoGPSEquipe = Value
      End Set
   End Property   
   
   Public Property SituacaoGPSVeiculo As BOMonitorDevices.eSituacaoDevice
      Get
         Return _SituacaoGPSVeiculo
      End Get
      Set
         _SituacaoGPSVeiculo = Value
      End Set
   End Property
   
   Public Property PartidaEquipe As DateTime?
      Get
         Return _PartidaEquipe
      End Get
      Set
         _PartidaEquipe = Value
      End Set
   End Property
   
   Public Property NoDestino As DateTime?
      Get
         Return _NoDestino
      End Get
      Set
         _NoDestino = Value
      End Set
   End Property
   
   Public Property ChegadaLocal As DateTime?
      Get
         Return _ChegadaLocal
      End Get
      Set
         _ChegadaLocal = Value
      End Set
   End Property
   
   Public Property Horario As DateTime?
      Get
         Return _Horario
      End Get
      Set
         _Horario = Value
      End Set
   End Property
   
   Public Overrides Function ToString() As String
      
      Dim strRet As New StringBuilder
      
      ' With communication monitoring off the result is an empty string, even when the GPS flags
      ' are on, because those checks are nested inside this one.
      If BOMonitorDevices.MonitorarComunicacaoDevices Then
      
         strRet.AppendFormat("Situação do Dispositivo: {0}{1}{2}{0}", vbCrLf, vbTab, Me.SituacaoDevice.ToString)     
         
         If BOMonitorDevices.MonitorarGPSEquipe Then
            strRet.AppendFormat("Situação do GPS Equipe: {0}{1}{2}{0}", vbCrLf, vbTab, Me.SituacaoGPSEquipe.ToString)
         End If
            
         If BOMonitorDevices.MonitorarGPSVeiculo Then
            strRet.AppendFormat("Situação do GPS Veículo: {0}{1}{2}{0}", vbCrLf, vbTab, Me.SituacaoGPSVeiculo.ToString)
         End If   
         
         If Me.Horario.HasValue Then
            ' Each entry is a label, a line break, a tab, the value and a line break; the time
            ' uses the current culture's short date and time formats.
            strRet.AppendFormat("Informação obtida em: {0}{1}{2} {3}{0}", vbCrLf, vbTab, Me.Horario.Value.ToShortDateString, Me.Horario.Value.ToShortTimeString)
         End If   
      
      End If
      
      Return strRet.ToString
      
   End Function
   
End Class
