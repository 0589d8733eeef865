Namespace Checklist
    ''' <summary>
    ''' Indicadores de resposta de checklist
    ''' </summary>
    Public Enum eIndicacaoChecklist

        ''' <summary>
        ''' Indicador que ainda deve ser respondido
        ''' </summary>
        Indefinido = 0

        ''' <summary>
        ''' Indicador que ainda não foi enviado
        ''' </summary>
        Pendente = 1

        ''' <summary>
        ''' Indicador enviado
        ''' </summary>
        Enviado = 2

        ''' <summary>
        ''' Checklist não pertence ao usuario
        ''' </summary>
        NaoRespondido = 3

    End Enum

End Namespace
