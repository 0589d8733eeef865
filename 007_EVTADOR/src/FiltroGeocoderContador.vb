''' <summary>
''' Holds one Integer? code and three Date? values, all initially Nothing.
''' </summary>
Public Class FiltroGeocoderContador
    Public CodGC As Integer?
    Public Data As Date?
    Public DataI As Date?
    Public DataF As Date?
End Class
