' Contract for sending a PCR alert notification identified by patient code.
Namespace PCR
    Public Interface IPCRNotificador
        Sub EnviaNotificacaoAlertaPCR(CodPaciente As Integer)
    End Interface
End Namespace
