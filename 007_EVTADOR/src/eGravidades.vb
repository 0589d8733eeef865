''' <summary>
''' Stores severity in a Byte from Ileso at 1 to Morte at 6, with 0 unnamed.
''' </summary>
Public Enum eGravidades As Byte
    Ileso = 1
    Pequena = 2
    Media = 3
    Severa = 4
    Indeterminada = 5
    Morte = 6
End Enum
