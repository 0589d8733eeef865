' Two parallel action sets, each implicitly SemAcao 0, Atualizar 1, Remover 2.
Namespace Torvilia
    Public Enum eAcaoEncaminhamento
        SemAcao
        Atualizar
        Remover
    End Enum

    Public Enum eAcaoRestricao
        SemAcao
        Atualizar
        Remover
    End Enum
End Namespace
