''' <summary>
''' Filtro para busca na tabela de mapeamento de chamdos das terceirizadas.
''' </summary>
Public Class FiltroChamadoTerceirizada
    ''' <summary>
    ''' Filtrar por codigo do chamado.
    ''' </summary>
    Public CodChamado As System.Nullable(Of Integer)

    ''' <summary>
    ''' Filtrar por codigo do chamado externo.
    ''' </summary>
    Public CodChamadoExt As System.Nullable(Of Integer)

    ''' <summary>
    ''' Filtrar por codigo do chamado externo nulo.
    ''' </summary>
    Public CodChamadoExtNulo As System.Nullable(Of Boolean)

    ''' <summary>
    ''' Filtrar por chamado da terceirizada.
    ''' </summary>
    Public CodChamadoTerceirizada As System.Nullable(Of Integer)

    ''' <summary>
    ''' Filtrar por codigo da terceirizada.
    ''' </summary>
    Public CodTerceirizada As Nullable(Of Integer)

    ''' <summary>
    ''' Filtrar por sincronizado
    ''' </summary>
    Public Sincronizado As Nullable(Of Boolean)

    ''' <summary>
    ''' Filtrar por chamado aberto
    ''' </summary>
    Public ChamadoAberto As Nullable(Of Boolean)
End Class
