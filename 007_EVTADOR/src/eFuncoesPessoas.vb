''' <summary>
''' Codes person functions, and 4 and 5 are unused, so Condutor's 6 follows 3.
''' </summary>
Public Enum eFuncoesPessoas
    Medico = 1
    Telefonista = 2
    RadioOperador = 3
    Condutor = 6
    TecnicoEnfermagem = 7
    Enfermeiro = 8
    Gestao = 9
End Enum
