''' <summary>
''' Holds Integer? triples for Cod and GpsDadosCod plus a single GpsId string.
''' </summary>
Public Class FiltroGpsUltLeitura
    Public Cod As Integer?
    Public CodI As Integer?
    Public CodF As Integer?
    Public GpsDadosCod As Integer?
    Public GpsDadosCodI As Integer?
    Public GpsDadosCodF As Integer?
    Public GpsId As String
End Class
