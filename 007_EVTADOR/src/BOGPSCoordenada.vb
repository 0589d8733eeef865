''' <summary>
''' Holds one latitude and longitude pair as two public doubles.
''' </summary>
Public Class BOGPSCoordenada
    Public GpsLat As Double
    Public GpsLong As Double

    Public Sub New()

    End Sub

    Public Sub New(lat As Double, lng As Double)
        GpsLat = lat
        GpsLong = lng
    End Sub

End Class
