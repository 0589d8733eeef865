''' <summary>
''' Codes gender as 1 or 2, so the default value 0 has no member.
''' </summary>
Public Enum eGenero
    Masculino = 1
    Feminino = 2
End Enum
