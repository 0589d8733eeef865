''' <summary>
''' Numbers eleven event origins consecutively from 1 to 11, leaving 0 unnamed.
''' </summary>
Public Enum eOrigensEventos
    SAPHCliente = 1
    SAPHMovel = 2
    CercaEletronica = 3
    PainelControle = 4
    SAPHDWManager = 5
    SAPHMovelService = 6
    SAPHMainService = 7
    SAPHChecklist = 8
    SAPHUS = 9
    Automacao = 10
    Geracao = 11
End Enum
