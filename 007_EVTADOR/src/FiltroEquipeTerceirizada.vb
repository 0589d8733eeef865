''' <summary>
''' Filtro para busca na tabela de equipe da terceirizada.
''' </summary>
Public Class FiltroEquipeTerceirizada
    ''' <summary>
    ''' Filtrar por codigo da equipe local. 
    ''' </summary>
    Public CodEquipe As System.Nullable(Of Integer)

    ''' <summary>
    ''' Filtrar por codigo da equipe externa.
    ''' </summary>
    Public CodEquipeTerceirizada As System.Nullable(Of Integer)

    ''' <summary>
    ''' Filtrar por codigo da terceirizada.
    ''' </summary>
    Public CodTerceirizada As Nullable(Of Integer)
End Class
