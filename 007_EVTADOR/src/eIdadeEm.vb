''' <summary>
''' Numbers the units Anos, Meses and Dias as 1 to 3, leaving 0 unnamed.
''' </summary>
Public Enum eIdadeEm
    Anos = 1
    Meses = 2
    Dias = 3
End Enum
