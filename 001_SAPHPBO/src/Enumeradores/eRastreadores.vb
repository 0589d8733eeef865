Namespace Enumeradores
''' <summary>
''' Ambos (3) equals Veiculo (1) plus Dispositivo (2).
''' </summary>
Public Enum eRastreadores
    Nenhum = 0
    Veiculo = 1
    Dispositivo = 2
    Ambos = 3
End Enum
End Namespace
