' Holds optional criteria that MontaFiltros turns into ANDed WHERE conditions.
Option Explicit On
Public Class FiltroGPSEnviar
	Public CodGE As Nullable(Of Integer)
	Public CodGEI As Nullable(Of Integer)
	Public CodGEF As Nullable(Of Integer)
	Public GpsId As String
	Public Dados As String
	Public ListaGPSID As String
End Class
