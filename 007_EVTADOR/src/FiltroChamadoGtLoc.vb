''' <summary>
''' Carries filter values as public fields: codes and coordinates are nullable, address parts are
''' plain strings, and a field left Nothing holds no value.
''' </summary>
Public Class FiltroChamadoGtLoc
	Public CodChamadoGtLoc As Integer?
	Public CodChamadoGtLocI As Integer?
	Public CodChamadoGtLocF As Integer?
	Public CodChamado As Integer?
	Public CodChamadoI As Integer?
	Public CodChamadoF As Integer?
	Public Timestamp As Integer?
	Public Latitude As Double?
	Public Longitude As Double?
	Public Raio As Decimal?
	Public Cidade As String
	Public Bairro As String
	Public Logradouro As String
	Public Numeral As String
End Class
