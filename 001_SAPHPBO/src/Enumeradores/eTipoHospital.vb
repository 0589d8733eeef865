Namespace Enumeradores
''' <summary>
''' Starts at zero, so a default value means Hospital24H.
''' </summary>
Public Enum eTipoHospital As Integer
    Hospital24H = 0
    HospitalDia = 1
    UnidadeSaude = 2
End Enum
End Namespace
