''' <summary>
''' Numbers five georeferencing origins from Veiculo at 0 to Concorrentes at 4.
''' </summary>
Public Enum eGeorreferenciamentoOrigem
    Veiculo = 0
    Equipe = 1
    PreferenciaVeiculo = 2
    PreferenciaEquipe = 3
    Concorrentes = 4
End Enum
