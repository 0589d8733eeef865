Namespace Torvilia
''' <summary>
''' Filtro da tabela TORVILIA_CHAMADOS
''' </summary>
''' <remarks>    
''' Data de geração: 27/08/2018 11:40:20
'''</remarks>
Public Class FiltroTorviliaChamado
    '*************************************************************************
    ' Atributos do objeto filtro
    '*************************************************************************
    Public CodChamado As Nullable(Of Integer)
    ''' <summary>
    ''' Fields left Nothing add no condition. The fields that are set are combined with AND.
    ''' </summary>
    Public IdAbertura As Nullable(Of Guid)

End Class
End Namespace
