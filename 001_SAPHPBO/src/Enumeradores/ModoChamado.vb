Namespace Enumeradores
''' <summary>
''' Modes numbered 1 to 6 with no zero member, so a default-initialised variable matches no mode.
''' </summary>
Public Enum ModoChamado As Integer
    Abertura = 1
    AberturaTelefone = 2
    Informacoes = 3
    Decisao = 4
    Visualizar = 5
    Faturamento = 6
End Enum
End Namespace
