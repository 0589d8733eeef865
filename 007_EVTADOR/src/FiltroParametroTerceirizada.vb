''' <summary>
''' Filtro para busca na tabela de parâmetros da terceirizada.
''' </summary>
Public Class FiltroParametroTerceirizada
    ''' <summary>
    ''' Filtrar por código do parâmetro.
    ''' </summary>
    Public CodPT As Nullable(Of Integer)

    ''' <summary>
    ''' Filtrar por descrição do parâmetro.
    ''' </summary>
    Public Descricao As String

    ''' <summary>
    ''' Filtrar por codigo da terceirizada.
    ''' </summary>
    Public CodTerceirizada As Nullable(Of Integer)

    ''' <summary>
    ''' Filtrar por codigo da terceirizada nulo.
    ''' </summary>
    Public CodTerceirizadaNulo As Nullable(Of Boolean)

    ''' <summary>
    ''' Filtrar por nome do parâmetro.
    ''' </summary>
    Public Nome As String

    ''' <summary>
    ''' Filtrar por tipo do parâmetro.
    ''' </summary>
    Public TipoParametro As Nullable(Of Integer)

    ''' <summary>
    ''' Filtrar por tipo do parâmetro >= 
    ''' </summary>
    Public TipoParametroI As Nullable(Of Integer)

    ''' <summary>
    ''' Filtrar por tipo do parâmetro <= 
    ''' </summary>
    Public TipoParametroF As Nullable(Of Integer)

    ''' <summary>
    ''' Filtrar por tipo do valor.
    ''' </summary>
    Public TipoValor As Nullable(Of Integer)

    ''' <summary>
    ''' Filtrar por tipo do valor >=
    ''' </summary>
    Public TipoValorI As Nullable(Of Integer)

    ''' <summary>
    ''' Filtrar por tipo do valor <=
    ''' </summary>
    Public TipoValorF As Nullable(Of Integer)

    ''' <summary>
    ''' Filtrar por multivalorado ou não.
    ''' </summary>
    Public Unico As Nullable(Of Boolean)

    ''' <summary>
    ''' Filtrar por valor bit.
    ''' </summary>
    Public ValorBit As Nullable(Of Boolean)

    ''' <summary>
    ''' Filtrar por valor date.
    ''' </summary>
    Public ValorDate As Nullable(Of DateTime)

    ''' <summary>
    ''' Filtrar por valor date >=.
    ''' </summary>
    Public ValorDateI As Nullable(Of DateTime)

    ''' <summary>
    ''' Filtrar por valor date <=.
    ''' </summary>
    Public ValorDateF As Nullable(Of DateTime)

    ''' <summary>
    ''' Filtrar por valor int.
    ''' </summary>
    Public ValorInt As Nullable(Of Integer)

    ''' <summary>
    ''' Filtrar por valor int >=.
    ''' </summary>
    Public ValorIntI As Nullable(Of Integer)

    ''' <summary>
    ''' Filtrar por valor int <=.
    ''' </summary>
    Public ValorIntF As Nullable(Of Integer)

    ''' <summary>
    ''' Filtrar por valor string.
    ''' </summary>
    Public ValorString As String
End Class
