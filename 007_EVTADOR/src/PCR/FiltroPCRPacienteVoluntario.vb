' Carries optional values as public fields with no behaviour. Value-type fields are Nullable, so
' each one starts as Nothing.
Namespace PCR

    Public Class FiltroPCRPacienteVoluntario

#Region "[ PROPRIEDADES ]"

        Public CodPaciente As Int32?

        Public CodPCRPacienteVoluntario As Int32?

        Public CodPCRVoluntario As Int32?

        Public Datahora As Date?

        Public DatahoraI As Date?

        Public DatahoraF As Date?

        Public Situacao As Int32?

        Public Timestamp As Int32?

#End Region

    End Class

End Namespace
