''' <summary>
''' Codes urgency-end reasons, with Indefinido at 0 followed by 1 and 2.
''' </summary>
Public Enum eMotivoFimUrgencia
    Indefinido = 0
    NovoEventoUrgencia = 1
    ContatoEquipe = 2
End Enum
