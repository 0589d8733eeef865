' Implicit values: Nenhuma 0, Cancelavel 1, Opcao 2, Informacao 3.
Namespace SuporteOperacoes
    Public Enum eTipoConfirmacao
        Nenhuma
        Cancelavel
        Opcao
        Informacao
    End Enum
End Namespace
