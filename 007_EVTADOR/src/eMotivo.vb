''' <summary>
''' Socorro = 0, so an unassigned motive reads as Socorro.
''' </summary>
Public Enum eMotivo
    Socorro = 0
    SocorroMultiplo = 1
    Transporte = 2
    OutrosEventos = 3
End Enum
