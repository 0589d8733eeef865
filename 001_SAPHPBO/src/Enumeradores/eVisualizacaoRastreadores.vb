Namespace Enumeradores
''' <summary>
''' Values 0–2 pair a trail or icon for vehicle and device; 3–4 name a single trail.
''' </summary>
Public Enum eVisualizacaoRastreadores As Integer
    RastroVeiculoRastroDispositivo = 0
    RastroVeiculoIconeDispositivo = 1
    IconeVeiculoRastroDispositivo = 2
    RastroVeiculo = 3
    RastroDispositivo = 4
End Enum
End Namespace
