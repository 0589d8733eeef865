''' <summary>
''' Has no explicit values, so the five members number 0 to 4 by position.
''' </summary>
Public Enum eLocalCID
    Cadastro
    RegLocal
    RegTelefone
    Transporte
    SelMultipla
End Enum
