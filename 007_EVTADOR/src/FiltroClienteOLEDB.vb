''' <summary>
''' Holds client search criteria as public fields with no logic of its own. The nullable Integer,
''' Date and Boolean fields start as Nothing, which stays distinct from 0, a date or False. UseLike
''' is the only field with an explicit default, False. Every other field is Nothing until a caller
''' sets it. Several criteria come in groups of three fields with the same stem, such as DataNasc,
''' DataNascI and DataNascF. Whoever builds the query decides which of these fields it reads.
''' </summary>
Public Class FiltroClienteOLEDB
    Public Alergias As String
    Public Altura As String
    Public Bandeiras As String
    Public Campo1 As String
    Public Campo2 As String
    Public Campo8 As String
    Public Campo9 As String
    Public Campo10 As String
    Public Campo11 As String
    Public Campo12 As String
    Public Campo3 As Integer?
    Public Campo3I As Integer?
    Public Campo3F As Integer?
    Public Campo4 As Date?
    Public Campo4I As Date?
    Public Campo4F As Date?
    Public Campo5 As Date?
    Public Campo5I As Date?
    Public Campo5F As Date?
    Public Campo6 As Date?
    Public Campo6I As Date?
    Public Campo6F As Date?
    Public Campo7 As Date?
    Public Campo7I As Date?
    Public Campo7F As Date?
    Public CirurgiasRealizadas As String
    Public CodCliente As String
    Public CpfCnpj As String
    Public DataInclusao As Date?
    Public DataInclusaoI As Date?
    Public DataInclusaoF As Date?
    Public DataInclusaoFF As Date?
    Public DataNasc As Date?
    Public DataNascI As Date?
    Public DataNascF As Date?
    Public Doencas As String
    Public EstCivil As String
    Public FiliacaoMae As String
    Public FiliacaoPai As String
    Public HospitaisAtendimento As String
    Public Hospitalizacao As String
    Public MedicamentosUso As String
    Public MedicosAtendimento As String
    Public Nome As String
    Public Peso As String
    Public Profissao As String
    Public Religiao As String
    Public Sexo As String
    Public Telefone As String
    Public Ativos As Boolean?

    Public UseLike As Boolean = False

    Public sCodCliente As String
    Public PesquisaPeloDiaNascimento As Boolean?
    Public PesquisaPeloMesNascimento As Boolean?
    Public PesquisaPeloAnoNascimento As Boolean?
End Class
