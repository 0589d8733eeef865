''' <summary>
''' Codes motives consecutively from Socorro at 0 to Servico at 11, with NaoDefinido set apart at
''' -1.
''' </summary>
Public Enum eMotivo
    Socorro = 0
    SocorroMultiplo = 1
    Transporte = 2
    OutrosEventos = 3
    HospitalizacaoIndevida = 4
    Ciclico = 5
    MudancaDestino = 6
    Agendamento = 7
    ReguladoLocal = 8
    IntecorrenciaDependente = 9
    IgnorarAgendamento = 10
    Servico = 11
    NaoDefinido = -1
End Enum
