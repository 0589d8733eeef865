Namespace Enumeradores
Public Enum eDecisoes
    IntervencaoNecessariaEPossivel = 1
    IntervencaoNecessariaESemMeios = 2
    IntervencaoNaoPertinente = 3
    SemDadosParaDecidir = 4
    NaoAtribuida = 5
    RemocaoNecessariaEPossivel = 6
    RemocaoNaoNecessaria = 7
    APHNaoRealizado = 8
    Cancelado = 9
    MantemRegulacao = 10
    TrasnferidoApoioRegulacao = 11
End Enum
End Namespace
