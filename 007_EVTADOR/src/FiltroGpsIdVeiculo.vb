''' <summary>
''' Same field layout as FiltroGPSIDEquipe, with CodGpsIdVeiculo and CodVeiculo in place of
''' CodGpsIdEquipe and CodEquipe.
''' </summary>
Public Class FiltroGPSIDVeiculo
    Public CodGpsIdVeiculo As Integer?
    Public CodGpsIdVeiculoI As Integer?
    Public CodGpsIdVeiculoF As Integer?
    Public CodVeiculo As Integer?
    Public CodVeiculoI As Integer?
    Public CodVeiculoF As Integer?
    Public DataInicio As Date?
    Public DataInicioI As Date?
    Public DataInicioF As Date?
    Public DataFim As Date?
    Public DataFimI As Date?
    Public DataFimF As Date?
    Public GPSId As String
    Public bDataFim As Boolean?
End Class
