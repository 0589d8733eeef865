''' <summary>
''' Search filter for BOAvaliacaoNova.CarregaArray. Timestamp keeps rows whose TSTAMP is greater.
''' </summary>
Public Class FiltroAvaliacaoNova
    Public CodAvaliacaoNova As Integer?
    Public CodAvaliacaoNovaI As Integer?
    Public CodAvaliacaoNovaF As Integer?
    Public CodChamado As Integer?
    Public CodChamadoI As Integer?
    Public CodChamadoF As Integer?
    Public CodPaciente As Integer?
    Public CodPacienteI As Integer?
    Public CodPacienteF As Integer?
    Public Datahora As Date?
    Public DatahoraI As Date?
    Public DatahoraF As Date?
    Public Timestamp As Integer?
End Class
