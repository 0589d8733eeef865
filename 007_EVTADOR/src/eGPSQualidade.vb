''' <summary>
''' Grades location quality consecutively from Desconhecido at 0 to Nulo at 10.
''' </summary>
Public Enum eGPSQualidade
    Desconhecido = 0
    Impreciso = 1
    Proximo = 2
    Exato = 3
    Equipe = 4
    TrueTracker = 5
    Cadastro = 6
    AppSamu192 = 7
    SAPHGtLoc = 8
    NaoLocalizado = 9
    Nulo = 10
End Enum
