''' <summary>
''' Filtro para busca na tabela de tradução de campos locais para campos da terceirizada.
''' Se for informado mais de um filtro, a ligação é no padrão AND.
''' </summary>
Public Class FiltroTerceirizadaTradutor
    ''' <summary>
    ''' Filtrar por codigo da tradução.
    ''' </summary>
    Public CodTerceirizadaTradutor As Nullable(Of Integer)

    ''' <summary>
    ''' Filtrar por código da terceirizada.
    ''' </summary>
    Public CodTerceirizada As Nullable(Of Integer)

    ''' <summary>
    ''' Filtrar por tipo.
    ''' </summary>
    Public Tipo As Nullable(Of Integer)

    ''' <summary>
    ''' Filtrar por valor local.
    ''' </summary>
    Public ValorLocal As String

    ''' <summary>
    ''' Filtrar por valor local nulo.
    ''' </summary>
    Public ValorLocalNulo As Nullable(Of Boolean)
End Class
