''' <summary>
''' Search criteria for comments on geofence alerts. All fields start as Nothing, so an unset
''' criterion differs from one set to 0.
''' </summary>
Public Class FiltroAlertaCercaComentario
#Region " Propriedades "

    Public CodAc As Integer?

    Public CodAcI As Integer?

    Public CodAcF As Integer?

    Public CodAcc As Integer?

    Public CodAccI As Integer?

    Public CodAccF As Integer?

    Public CodUsuario As Integer?

    Public CodUsuarioI As Integer?

    Public CodUsuarioF As Integer?

    Public Comentario As String

    Public Datahora As Date?

    Public DatahoraI As Date?

    Public DatahoraF As Date?

    Public Timestamp As Integer?

#End Region

End Class
