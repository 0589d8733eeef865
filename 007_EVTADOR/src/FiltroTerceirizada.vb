''' <summary>
''' Filtro para busca na tabela de terceirizadas.
''' </summary>
<Serializable()>
Public Class FiltroTerceirizada
    ''' <summary>
    ''' Se é apenas trazer terceirizadas ativas.
    ''' </summary>
    Public Ativo As Nullable(Of Boolean)

    ''' <summary>
    ''' Filtrar pelo código da terceirizada.
    ''' </summary>
    Public CodTerceirizada As Nullable(Of Integer)

    ''' <summary>
    ''' Filtrar pelo nome.
    ''' </summary>
    Public Nome As String

    ''' <summary>
    ''' Filtro por Date Time Stamp.
    ''' </summary>
    Public Timestamp As Nullable(Of Int32)
End Class
