''' <summary>
''' Indefinida and ConsultarLogs get the implicit values 0 and 1, the Apropriacao operations use 100
''' to 108 with 101 skipped, and EquipeTrocaVeiculo is 200.
''' </summary>
Public Enum eOperacoes
    Indefinida
    ConsultarLogs

    ApropriacaoInserir = 100
    ApropriacaoRemover = 102
    ApropriacaoFechar = 103
    ApropriacaoExportar = 104
    ApropriacaoReabrir = 105
    ApropriacaoApropriarItem = 106
    ApropriacaoTrocarTipoCliente = 107
    ApropriacaoTrocarCodCliente = 108

    EquipeTrocaVeiculo = 200
End Enum
