''' <summary>
''' Holds three destination-selection settings, from Unidade at 0 to SemIndicacao at 2.
''' </summary>
Public Enum eParametroSelecaoDestino
    Unidade = 0
    UnidadeOuEndereco = 1
    SemIndicacao = 2
End Enum
