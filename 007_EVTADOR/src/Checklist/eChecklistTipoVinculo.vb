' Checklist link kinds with explicit codes 0 to 3; SemVinculo is 3.
Namespace Checklist

    Public Enum eChecklistTipoVinculo
        Integrante = 0
        CidadeEquipe = 1
        RegiaoEquipe = 2
        SemVinculo = 3
    End Enum

End Namespace
