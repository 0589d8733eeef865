' Carries filter values as public nullable fields; a field left Nothing holds no value, and none
' of the fields is checked or combined here.
Option Strict On
Option Explicit On


Public Class FiltroChamadoDistancia
	Public CodChamado As Integer?
	Public CodUsuario As Integer?
	Public CodLocalOrigem As Integer?
	Public CodLocalDestino As Integer?
	Public CodHospitalOrigem As Integer?
	Public CodHospitalDestino As Integer?
	Public Horario As DateTime?
	Public HorarioI As DateTime?
	Public HorarioF As DateTime?
	Public HorarioInformacao As DateTime?
	Public HorarioInformacaoI As DateTime?
	Public HorarioInformacaoF As DateTime?
	Public Distancia As DateTime?
	Public DistanciaI As DateTime?
	Public DistanciaF As DateTime?
End Class
