Public Class FiltroGPSIDEquipe
    Public CodGpsIdEquipe As Integer?
    Public CodGpsIdEquipeI As Integer?
    Public CodGpsIdEquipeF As Integer?
    Public CodEquipe As Integer?
    Public CodEquipeI As Integer?
    Public CodEquipeF As Integer?
    Public DataInicio As Date?
    Public DataInicioI As Date?
    Public DataInicioF As Date?
    Public DataFim As Date?
    Public DataFimI As Date?
    Public DataFimF As Date?
    Public GPSId As String
    ''' <summary>
    ''' bDataFim is a separate Boolean? criterion beside the DataFim range. Nothing leaves it unset.
    ''' </summary>
    Public bDataFim As Boolean?
End Class
