''' <summary>
''' Holds optional GPS criteria for a vehicle and a team as public fields with no logic. Each
''' Nullable or String field stays Nothing until set.
''' </summary>
Public Class FiltroEventoGPS
    Public CodEventoGPS As Nullable(Of Integer)

    Public CodEvento As Nullable(Of Integer)

    Public DatahoraVeiculo As Nullable(Of Date)
    Public DatahoraVeiculoI As Nullable(Of Date)
    Public DatahoraVeiculoF As Nullable(Of Date)

    Public GpsIdVeiculo As String

    ''' <summary>
    ''' Coordinates are held as Single, not Double.
    ''' </summary>
    Public GpsLatVeiculo As Nullable(Of Single)
    Public GpsLatVeiculoI As Nullable(Of Single)
    Public GpsLatVeiculoF As Nullable(Of Single)

    Public GpsLongVeiculo As Nullable(Of Single)
    Public GpsLongVeiculoI As Nullable(Of Single)
    Public GpsLongVeiculoF As Nullable(Of Single)

    Public DatahoraEquipe As Nullable(Of Date)
    Public DatahoraEquipeI As Nullable(Of Date)
    Public DatahoraEquipeF As Nullable(Of Date)

    Public GpsIdEquipe As String

    Public GpsLatEquipe As Nullable(Of Single)
    Public GpsLatEquipeI As Nullable(Of Single)
    Public GpsLatEquipeF As Nullable(Of Single)

    Public GpsLongEquipe As Nullable(Of Single)
    Public GpsLongEquipeI As Nullable(Of Single)
    Public GpsLongEquipeF As Nullable(Of Single)
End Class
