''' <summary>
''' Socorro = 0, so an unassigned motive reads as Socorro.
''' </summary>
Public Enum eMotivo
    Socorro = 0
    SocorroMultiplo = 1
    Transporte = 2
    OutrosEventos = 3
    HospitalizacaoIndevida = 4
    Clinico = 5
    Trauma = 6
    Ciclico = 7
    MudancaDestino = 8
    Agendamento = 9
    ReguladoLocal = 10
    IntecorrenciaDependente = 11
    IgnorarAgendamento = 12
    Servico = 13
    NaoDefinido = -1
End Enum
