''' <summary>
''' Plain field holder of search criteria, all starting as Nothing. Code lists appear in two forms:
''' ListaCodTipoVeiculo is a List(Of Integer), while ListaCodVeiculo is a String.
''' </summary>
Public Class FiltroVeiculo
  Public Ano As Integer?
  Public AnoI As Integer?
  Public AnoF As Integer?
  Public CodCentral As Integer?
  Public CodCentralI As Integer?
  Public CodCentralF As Integer?
  Public CodCidade As Integer?
  Public CodTipoVeiculo As Integer?
  Public CodVeiculo As Integer?
  Public CodVeiculoI As Integer?
  Public CodVeiculoF As Integer?
  Public Marca As String
  Public Modelo As String
  Public Placa As String
  Public Tipo As String
  Public GPSId As String
  Public GPSIP As String
  Public Timestamp As Integer?
  Public ListaCodTipoVeiculo As List(Of Integer)
  Public ListaCodVeiculo As String
  Public AtreladoEquipe As Boolean?
  Public Ativo As Boolean?
  ''' <summary>
  ''' The Odometro fields are Int64?, so readings above Integer.MaxValue (2,147,483,647) fit.
  ''' </summary>
  Public Odometro As Int64?
  Public OdometroI As Int64?
  Public OdometroF As Int64?
  Public LimiteOdometro As Int64?

End Class
