''' <summary>
''' Numbers seven observation kinds from 1 to 7, with no member at 0.
''' </summary>
Public Enum eObservacao
    SAPHMovel = 1
    TelaChamado = 2
    ConsultaImpressaoBoletimAPH = 3
    SOSUnimedWCF = 4
    SAPHWebService = 5
    SAPHGestao = 6
    EnvioDestino = 7
End Enum
