''' <summary>
''' Codes a parameter value type, from TypeString at 1 to TypeBoolean at 6.
''' </summary>
Public Enum eParamType
    TypeString = 1
    TypeInteger = 2
    TypeDouble = 3
    TypeDate = 4
    TypeMonth = 5
    TypeBoolean = 6
End Enum
