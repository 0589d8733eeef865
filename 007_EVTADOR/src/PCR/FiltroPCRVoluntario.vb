' Carries optional values as public fields with no behaviour. Value-type fields, including Ativo,
' are Nullable, so each one starts as Nothing.
Namespace PCR

    Public Class FiltroPCRVoluntario

#Region "[ PROPRIEDADES ]"

        Public Ativo As Boolean?

        Public CelularDDD As String

        Public CelularNumero As String

        Public CodPCRVoluntario As Int32?

        Public Conselho As String

        Public DataNascimento As Date?

        ''' <summary>
        ''' DataNascimento comes with an I/F-suffixed pair alongside the single value.
        ''' </summary>
        Public DataNascimentoI As Date?

        Public DataNascimentoF As Date?

        Public Email As String

        Public Nome As String

        Public NumeroConselho As String

        Public Timestamp As Int32?

#End Region

    End Class

End Namespace
