Namespace Enumeradores
Public Enum eEventos As Integer
    Deslocar = 1
    Comunicado = 2
    Deslocando = 3
    NoLocal = 4
    Removendo = 5
    NoDestino = 6
    Retornando = 7
    Disponivel = 8
    Ocorrencia = 9
    Higienizacao = 10
    Manutencao = 11
    Abastecimento = 12
    Selecionado = 13
    Cancelado = 14
    ChegadaNaBase = 15
    HigienizacaoFim = 16
    AbastecimentoFim = 17
    Ciente = 19
    PacienteFicaNoLocal = 20
    RemoverPaciente = 21
    SolicitaHigienizacao = 22
    SolicitaAbastecimento = 23
    SolicitaManutencao = 24
    FimManutencao = 25
    InformarIntegrantes = 26
    RetornandoOrigem = 27
    ChegadaOrigem = 28
    OcorrenciaEmFA = 29
    SituacaoEquipeInativa = 30
    RemoverPacienteTransporte = 31
    InformarIntegrantesErro = 32
    InformarPlaca = 33
End Enum
End Namespace
