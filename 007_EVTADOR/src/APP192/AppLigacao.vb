' Plain public-field holders for filtering AppLigacao and AppLigacaoCompletada records: nullable
' codes, two insertion date-time fields each, a Chave string and a SemChamado flag.
Namespace APP192
    Public Class FiltroAppLigacao

        Public CodAppLigacao As Integer?
        Public DataHoraInsercaoI As Date?
        Public DataHoraInsercaoF As Date?
        Public Chave As String

    End Class

    Public Class FiltroAppLigacaoCompletada

        Public CodAppLigacaoCompletada As Integer?
        Public CodChamado As Integer?
        Public DataHoraInsercaoI As Date?
        Public DataHoraInsercaoF As Date?
        Public SemChamado As Boolean

    End Class

End Namespace
