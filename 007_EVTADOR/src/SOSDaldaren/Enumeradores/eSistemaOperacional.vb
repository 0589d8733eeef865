Namespace SOSDaldaren.Enumeradores
    ''' <summary>
    ''' Identifica o sistema operacional do dispositivo móvel
    ''' </summary>
    Public Enum eSistemaOperacional
        ''' <summary>
        ''' Sistema não identificado
        ''' </summary>
        Indeterminado = 0

        ''' <summary>
        ''' Sistema Android
        ''' </summary>
        Android = 1

        ''' <summary>
        ''' Sistema iOS
        ''' </summary>
        iOS = 2
    End Enum
End Namespace
