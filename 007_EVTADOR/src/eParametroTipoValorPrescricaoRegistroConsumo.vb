''' <summary>
''' Holds three settings: Nao at 0, SomenteCliente at 1 and Sim at 2.
''' </summary>
Public Enum eParametroTipoValorPrescricaoRegistroConsumo
    Nao = 0
    SomenteCliente = 1
    Sim = 2
End Enum
