''' <summary>
''' Holds the address parts and coordinates found by reverse geocoding, or a message in Erro when
''' the lookup failed.
''' </summary>
Public Class GeocoderRespostaReversa
  Public Property Logradouro As String
  Public Property Numeral As String
  Public Property Bairro As String
  Public Property Cidade As String
  Public Property Estado As String
  Public Property Pais As String
  Public Property CEP As String
  Public Property Latitude As Double?
  Public Property Longitude As Double?
  Public Property Erro As String
End Class
