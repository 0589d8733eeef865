''' <summary>
''' Holds four settings from Nao at 0 to Sim at 3, with the two optional settings in between.
''' </summary>
Public Enum eParametroTipoValorPrescricaoCheckListEquipe
    Nao = 0
    OpcionalNao = 1
    OpcionalSim = 2
    Sim = 3
End Enum
