Imports System.Xml.Serialization

Namespace APP192.Enumeradores

    ''' <summary>
    ''' Status das notificações de atualização de status de chamados para o APP192
    ''' </summary>
    ''' <remarks>A numeração dos status de erro deve iniciar com a primeira tentativa de erro sendo -2, caso contrário
    ''' o controle de tentativas não funcionará</remarks>
    Public Enum eStatusNotificacoes
        ''' <summary>
        ''' Erro ao processar notificação
        ''' </summary>
        ErroNoProcessamento = -1

        ''' <summary>
        ''' Notificação ainda não enviada
        ''' </summary>
        SemTentativasDeEnvio = 0

        ''' <summary>
        ''' Limite de tentativas de envio excedido
        ''' </summary>
        MaxTentativas = 1000

        ''' <summary>
        ''' Notificação foi enviada com sucesso
        ''' </summary>
        Enviada

        ''' <summary>
        ''' Dado alterado não necessita de notificação
        ''' </summary>
        NaoPertinente

        ''' <summary>
        ''' Dispositivo não registrado
        ''' </summary>
        DispositivoNaoRegistrado

        ''' <summary>
        ''' Chamados que atingiram o limite de tentativas
        ''' </summary>
        LimiteErrosAtingido
    End Enum

End Namespace
