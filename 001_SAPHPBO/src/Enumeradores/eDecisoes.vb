Namespace Enumeradores
''' <summary>
''' Values are explicit and not contiguous: 15 to 18 are unused, so 19 follows 14. There is no zero
''' member, so a default-initialised variable matches no decision.
''' </summary>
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
    Atender = 12
    BO_Cancelado = 13
    Cirurgica = 14
    NaoSeAplica = 19
    DecisaoDespacho = 20
    AtualizaRemocao = 21
    Despacho = 22
    Informação = 23
    DespachoUsuario = 24
    AutorizacaoEvento = 25
    RedirecionaEquipe = 26
    Solicitar = 27
    Agendar = 28
    PermanecerParado = 29
    RegulacaoConcluida = 30
    Transportar = 31
    Orientar = 32
    TS = 33
    UrgenciaEmerg = 34
    Desalocacao = 35
    Apoio = 36
End Enum
End Namespace
