#Region "Parâmetros de Equipe"
Public Class FiltroParametroEquipe
    Public CodPe As Integer?
    Public CodPeI As Integer?
    Public CodPeF As Integer?
    ''' <summary>
    ''' Descricao, Nome and ValorString are plain Strings, unlike the Nullable fields around them.
    ''' </summary>
    Public Descricao As String
    Public CodEquipe As Integer?
    Public Nome As String
    Public TipoParametro As Integer?
    Public TipoParametroI As Integer?
    Public TipoParametroF As Integer?
    Public TipoValor As Integer?
    Public TipoValorI As Integer?
    Public TipoValorF As Integer?
    Public Unico As Boolean?
    Public ValorBit As Boolean?
    Public ValorDate As Date?
    Public ValorDateI As Date?
    Public ValorDateF As Date?
    Public ValorInt As Integer?
    Public ValorIntI As Integer?
    Public ValorIntF As Integer?
    Public ValorString As String
End Class
#End Region
