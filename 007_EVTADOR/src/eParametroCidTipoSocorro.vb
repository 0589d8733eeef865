''' <summary>
''' Chooses between TipoSocorro at 0 and CID at 1 as the parameter.
''' </summary>
Public Enum eParametroCidTipoSocorro
    TipoSocorro = 0
    CID = 1
End Enum
