''' <summary>
''' Holds fields plus a nested clsFiltroGPS, which groups a GPS id with an optional start and end
''' date and an untyped Pai reference. ListaclsGPSID holds such entries but starts as Nothing, so a
''' caller must create the list before adding to it. ListaGPSID is a separate plain string.
''' </summary>
Public Class FiltroGPSDado
    Public Cod As Integer?
    Public CodI As Integer?
    Public CodF As Integer?
    Public GpsCurso As Single?
    Public GpsCursoI As Single?
    Public GpsCursoF As Single?
    Public GpsDh As Date?
    Public GpsDhI As Date?
    Public GpsDhF As Date?
    Public GpsId As String
    Public GpsLat As Single?
    Public GpsLatI As Single?
    Public GpsLatF As Single?
    Public GpsLong As Single?
    Public GpsLongI As Single?
    Public GpsLongF As Single?
    Public GpsVel As Single?
    Public GpsVelI As Single?
    Public GpsVelF As Single?
    Public ListaGPSID As String
    Public Class clsFiltroGPS
        Public GpsId As String
        Public GpsInicio As Date?
        Public GpsFim As Date?
        Public Pai As Object
    End Class
    Public ListaclsGPSID As List(Of clsFiltroGPS) = Nothing
    Public CodMaiorQue As Integer?
End Class
