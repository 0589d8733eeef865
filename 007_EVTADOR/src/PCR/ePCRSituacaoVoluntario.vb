' Volunteer situations numbered 1 to 5, so default zero matches none.
Namespace PCR
    Public Enum ePCRSituacaoVoluntario
        Recusa = 1
        Aceite = 2
        EmDeslocamento = 3
        NoLocal = 4
        Desistencia = 5
    End Enum
End Namespace
