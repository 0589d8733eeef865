Namespace Enumeradores
''' <summary>
''' Event types numbered 1 to 4, with no zero member.
''' </summary>
Public Enum eTipoEventoSmartphone As Integer
    Urgencia = 1
    Normal = 2
    Ocorrencia = 3
    Placa = 4
End Enum
End Namespace
