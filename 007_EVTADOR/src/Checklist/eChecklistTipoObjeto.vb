' Checklist object kinds with explicit codes: Equipe 0, Veiculo 1.
Namespace Checklist

    Public Enum eChecklistTipoObjeto
        Equipe = 0
        Veiculo = 1
    End Enum

End Namespace
