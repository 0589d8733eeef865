''' <summary>
''' Search criteria for geofence alerts. Every criterion is a nullable field or a String, so a new
''' filter starts with all of them Nothing. That keeps an unset criterion distinct from one set to 0
''' or a date.
''' </summary>
Public Class FiltroAlertaCerca
#Region " Propriedades "

    Public CodAc As Integer?

    Public CodAcI As Integer?

    Public CodAcF As Integer?

    Public CodBase As Integer?

    Public CodBaseI As Integer?

    Public CodBaseF As Integer?

    Public CodChamado As Integer?

    Public CodChamadoI As Integer?

    Public CodChamadoF As Integer?

    Public CodDecisao As Integer?

    Public CodDecisaoI As Integer?

    Public CodDecisaoF As Integer?

    Public CodEquipe As Integer?

    Public CodEquipeI As Integer?

    Public CodEquipeF As Integer?

    Public CodEvento As Integer?

    Public CodEventoI As Integer?

    Public CodEventoF As Integer?

    Public CodLocal As Integer?

    Public CodLocalI As Integer?

    Public CodLocalF As Integer?

    Public CodHospital As Integer?

    Public CodHospitalI As Integer?

    Public CodHospitalF As Integer?

    Public DadosAdicionais As String

    Public Datahora As Date?

    Public DatahoraI As Date?

    Public DatahoraF As Date?

    Public Descricao As String

    Public Status As Integer?

    Public StatusI As Integer?

    Public StatusF As Integer?

    Public TipoAlerta As Integer?

    Public TipoAlertaI As Integer?

    Public TipoAlertaF As Integer?

    Public Timestamp As Integer?

    Public DatahoraEvento As Date?

    Public DatahoraEventoI As Date?

    Public DatahoraEventoF As Date?

    ''' <summary>
    ''' Boolean? has three states, so Nothing here is distinct from an explicit False.
    ''' </summary>
    Public Fechado As Boolean?
    Public SemMissao As Boolean?

#End Region

End Class
