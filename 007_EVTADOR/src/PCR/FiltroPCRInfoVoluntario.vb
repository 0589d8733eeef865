' Carries optional values as public fields with no behaviour. Every value-type field is Nullable,
' so a new instance starts with all fields Nothing.
Namespace PCR

    Public Class FiltroPCRInfoVoluntario

#Region "[ PROPRIEDADES ]"

        Public CelularDDD As String

        Public CelularNumero As String

        Public CodPaciente As Int32?

        Public CodPCRInfoVoluntario As Int32?

        Public CodPCRVoluntario As Int32?

        Public Conselho As String

        Public Datahora As Date?

        ''' <summary>
        ''' Datahora has both a single field and an I/F-suffixed pair.
        ''' </summary>
        Public DatahoraI As Date?

        Public DatahoraF As Date?

        Public Email As String

        Public Nome As String

        Public NumeroConselho As String

        Public Situacao As Int32?

        Public Timestamp As Int32?

#End Region

    End Class

End Namespace
