Namespace Enumeradores
''' <summary>
''' Numbered 1 to 6; no zero member, so the default matches none.
''' </summary>
Public Enum eMetodoEnvioSmartphone
    IPDireto = 1
    GCM = 2
    AtualizacaoDispositivoTimer = 3
    AtualizacaoDispositivoComando = 4
    FCM = 5
    Viva_Voz = 6
End Enum
End Namespace
