''' <summary>
''' Holds only public fields with no logic. Every value-type field is nullable, and no constructor
''' sets anything. So every field, strings included, starts as Nothing, and an unset field stays
''' distinct from zero, False or an empty string.
''' </summary>
Public Class FiltroConsultaChamadoFaturar

    Public TipoCliente As Integer?
    Public CodClienteChamado As String
    Public NomeCliente As String
    Public NomePaciente As String
    Public CodChamado As Integer?
    Public Faturado As Boolean?
    Public DataAberturaI As DateTime?
    Public DataAberturaF As DateTime?
    Public DataAtendimentoI As DateTime?
    Public DataAtendimentoF As DateTime?
    Public MotivoChamado As Integer?
    Public UsaCID As Boolean?
    Public NomeClienteEmPaciente As String
    Public TipoSolicitante As Integer?
    Public DesconsiderarCancelados As Boolean?

End Class
