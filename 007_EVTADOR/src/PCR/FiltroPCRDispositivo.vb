' Carries a set of optional values as public fields and has no behaviour of its own. Every
' value-type field is Nullable, so a new instance starts with all fields Nothing.
Namespace PCR

    Public Class FiltroPCRDispositivo

#Region "[ PROPRIEDADES ]"

        Public Chave As String

        Public CodPCRDispositivo As Int32?

        Public CodPCRVoluntario As Int32?

        ''' <summary>
        ''' Each of the three dates has a single-value field, an I/F-suffixed pair and a
        ''' Null-suffixed Boolean?, and each of these can be set independently.
        ''' </summary>
        Public DataChave As Date?

        Public DataChaveI As Date?

        Public DataChaveF As Date?

        Public DataChaveNull As Boolean?

        Public DataDesregistro As Date?

        Public DataDesregistroI As Date?

        Public DataDesregistroF As Date?

        Public DataDesregistroNull As Boolean?

        Public DataRegistro As Date?

        Public DataRegistroI As Date?

        Public DataRegistroF As Date?

        Public DataRegistroNull As Boolean?

        Public Identificador As String

        Public Instalacao As String

        Public FCMRegistration As String

        Public Timestamp As Int32?

#End Region

    End Class

End Namespace
