''' <summary>
''' The single field is Boolean?, so Nothing is distinct from False.
''' </summary>
Public Class FiltroInfoGPS
	''' -----------------------------------------------------------------------------
	''' <summary>
	''' 	[InfoGPS] - Informações de geolocalização necessárias para controle de ocorrências
	''' 	e equipes.
	''' </summary>
    ''' -----------------------------------------------------------------------------
    Public InfoGPS As Boolean?
End Class
