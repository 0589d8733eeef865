' Checklist permission kinds with explicit values 0 through 3, in order.
Namespace Checklist

    Public Enum eChecklistTipoPermissao
        Visualizar = 0
        Responder = 1
        Solucionar = 2
        Integrante = 3
    End Enum

End Namespace
