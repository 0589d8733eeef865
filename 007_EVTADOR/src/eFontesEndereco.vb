''' <summary>
''' Codes six address sources from 1 to 6, with no member at 0.
''' </summary>
Public Enum eFontesEndereco
    Hospital = 1
    App = 2
    Copia = 3
    Referencia = 4
    Cliente = 5
    SAPHGtLoc = 6
End Enum
