''' <summary>
''' Search criteria for users' acknowledgements of geofence alerts. Every field is nullable and
''' starts as Nothing, so an unset criterion differs from one set to 0 or a date.
''' </summary>
Public Class FiltroAlertaCercaUsuario
#Region " Propriedades "

    Public CodAc As Integer?

    Public CodAcI As Integer?

    Public CodAcF As Integer?

    Public CodAcu As Integer?

    Public CodAcuI As Integer?

    Public CodAcuF As Integer?

    Public CodUsuario As Integer?

    Public CodUsuarioI As Integer?

    Public CodUsuarioF As Integer?

    Public DatahoraCiencia As Date?

    Public DatahoraCienciaI As Date?

    Public DatahoraCienciaF As Date?

    Public DatahoraExibicao As Date?

    Public DatahoraExibicaoI As Date?

    Public DatahoraExibicaoF As Date?

    Public NaoPerturbar As Date?

    Public NaoPerturbarI As Date?

    Public NaoPerturbarF As Date?

    Public Timestamp As Integer?

#End Region

End Class
