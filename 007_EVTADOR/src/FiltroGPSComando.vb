''' <summary>
''' Holds optional criteria for GPS command records: code and time values with I/F bounds, plus text
''' fields and a ListaGPSID string.
''' </summary>
Public Class FiltroGPSComando
	Public CodGC As System.Nullable (Of System.Int32)
	Public CodGCI As System.Nullable (Of System.Int32)
    Public CodGCF As System.Nullable(Of System.Int32)
    Public Comando As String
	Public GpsId As String
    Public Horario As System.Nullable(Of System.DateTime)
	Public HorarioI As System.Nullable (Of System.DateTime)
	Public HorarioF As System.Nullable (Of System.DateTime)
	Public Resposta As String
    Public ListaGPSID As String
End Class
