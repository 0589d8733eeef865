''' <summary>
''' Holds nullable values: two date pairs, a code, a CPF string and a flag.
''' </summary>
Public Class FiltroChamadosGeracaoBoletos
    Public DataAberturaI As Date?
    Public DataAberturaF As Date?
    Public DataAtendimentoI As Date?
    Public DataAtendimentoF As Date?
    Public CodChamado As Integer?
    Public CPFResponsavel As String
    Public BoletoGerado As Boolean?
End Class
