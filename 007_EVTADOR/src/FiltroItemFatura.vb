Public Class FiltroItemFatura
    Public CodChamado As Integer?
    Public CodChamadoI As Integer?
    Public CodChamadoF As Integer?
    Public CodFatura As Integer?
    Public CodFaturaI As Integer?
    Public CodFaturaF As Integer?
    Public CodItFatura As Integer?
    Public CodItFaturaI As Integer?
    Public CodItFaturaF As Integer?
    Public Datahora As Date?
    Public DatahoraI As Date?
    Public DatahoraF As Date?
    Public Descricao As String
    Public Paciente As String
    ''' <summary>
    ''' Single keeps about seven significant digits, so 1000000.01 is held as 1000000.0. ValorI and
    ''' ValorF have the same limit.
    ''' </summary>
    Public Valor As Single?
    Public ValorI As Single?
    Public ValorF As Single?

End Class
