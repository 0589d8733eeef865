''' <summary>
''' Criteria holder with public fields only. Every criterion is nullable, so Nothing stays distinct
''' from a real zero, an empty date or False.
''' </summary>
Public Class FiltroFatura
    ''' <summary>
    ''' Criteria such as Bairro need no ? suffix because String is a reference type and already
    ''' starts as Nothing, like every Nullable field here.
    ''' </summary>
    Public Bairro As String
    ''' <summary>
    ''' Single? holds single-precision values, so a decimal amount such as 0.1 is stored only
    ''' approximately, and equal-looking amounts may not compare equal.
    ''' </summary>
    Public BaseIss As Single?
    Public BaseIssI As Single?
    Public BaseIssF As Single?
    Public Cidade As String
    Public CodCliente As String
    Public CodFatura As Integer?
    Public CodFaturaI As Integer?
    Public CodFaturaF As Integer?
    Public CodUsuario As Integer?
    Public CodUsuarioI As Integer?
    Public CodUsuarioF As Integer?
    Public Cpf As String
    ''' <summary>
    ''' The brackets only escape the identifier; the field is still named Data where it is used.
    ''' </summary>
    Public [Data] As Date?
    Public DataI As Date?
    Public DataF As Date?
    Public DataConfirma As Date?
    Public DataConfirmaI As Date?
    Public DataConfirmaF As Date?
    Public Endereco As String
    Public InscricaoEstadual As String
    Public Iss As Single?
    Public IssI As Single?
    Public IssF As Single?
    Public Nf As String
    Public Nome As String
    Public Numeral As String
    Public Status As Integer?
    Public StatusI As Integer?
    Public StatusF As Integer?
    Public Uf As String
    Public ValorIss As Single?
    Public ValorIssI As Single?
    Public ValorIssF As Single?
    Public ValorTotal As Single?
    Public ValorTotalI As Single?
    Public ValorTotalF As Single?
    'Data da abertura do Chamado
    Public DataChamadoI As Date?
    ''' <summary>
    ''' DataChamadoI and DataChamadoF form a pair with no plain DataChamado beside them, unlike the
    ''' triples above.
    ''' </summary>
    Public DataChamadoF As Date?
    Public TipoCliente As Integer?
    Public CodClienteChamado As String
    Public NomeCliente As String
    Public NomePaciente As String
    Public CodChamado As Integer?
    Public Faturado As Boolean?
    Public Situacao As Integer?
    Public DataAberturaI As Date?
    Public DataAberturaF As Date?
    Public DataAtendimentoI As Date?
    Public DataAtendimentoF As Date?
    Public MotivoChamado As Integer?
    Public UsaCID As Boolean?
    Public NomeClienteEmPaciente As String
End Class
