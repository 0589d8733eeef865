''' <summary>
''' Members number 0 to 3 by position, so SelMultipla is 3 here but 4 in eLocalCID.
''' </summary>
Public Enum eLocalTipoSocorro
    Cadastro
    RegLocal
    RegTelefone
    SelMultipla
End Enum
