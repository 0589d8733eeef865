''' <summary>
''' Names two flows, with Regulacao as 1 and RadioOperacao as 2.
''' </summary>
Public Enum eFluxo
    Regulacao = 1
    RadioOperacao = 2
End Enum
