''' <summary>
''' Backs object kinds with Integer, with Indefinido at 0 and three Apropriacao levels at 1 to 3.
''' </summary>
Public Enum eObjeto As Integer
    Indefinido = 0

    Apropriacao = 1
    ApropriacaoConta = 2
    ApropriacaoContaItem = 3
End Enum
