''' <summary>
''' Codes position-update states, with NãoAtualizado at 0 and seven further states numbered 1 to 7.
''' </summary>
Public Enum eGPSSituacao
    NãoAtualizado = 0
    AtualizadoGPSUpdater = 1
    AtualizacaoGPSUpdaterInvalida = 2
    AtualizadoEquipeNoLocal = 3
    AtualizadoTrueTracker = 4
    AtualizadoCadastro = 5
    AtualizadoApp192 = 6
    AtualizadoSAPHGtLoc = 7
End Enum
