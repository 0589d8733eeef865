''' <summary>
''' Codes incident-location kinds consecutively from Normal at 0 to Base at 5.
''' </summary>
Public Enum eIncidenteLocais
    Normal = 0
    CancelaMissao = 1
    SolicitaApoioAMissao = 2
    DeslocamentoPaciente = 3
    UnidadeDestino = 4
    Base = 5
End Enum
