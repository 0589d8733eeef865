' Turns the eChecklistTipoAcao enumeration into list entries whose text comes from the localized
' resources through Valor2Texto and whose value is the enum member itself.
Imports TeldeRex
Namespace Checklist
Public Class BOChecklistTipoAcao

    Private Shared Function CriaListItem(tipo As eChecklistTipoAcao) As SyleNia.ListItem
        Return New SyleNia.ListItem(Valor2Texto(tipo), tipo)
    End Function
    ''' <summary>
    ''' oList is late-bound, so any object exposing an Items collection works; its existing items
    ''' are cleared first, then one entry is added per enum value in declaration order.
    ''' </summary>
    Public Shared Sub CarregaLista(ByRef oList As Object)
        oList.Items.Clear()

        For Each nItem As eChecklistTipoAcao In GetType(eChecklistTipoAcao).GetEnumValues()
            oList.Items.Add(CriaListItem(nItem))
        Next
    End Sub

    ''' <summary>
    ''' Only Solucionado has localized text; any other value gives an empty string.
    ''' </summary>
    Public Shared Function Valor2Texto(ByVal Valor As eChecklistTipoAcao) As String
        Select Case Valor
            Case eChecklistTipoAcao.Solucionado
                Return ML.Valor("eChecklistTipoAcao_Solucionado")

            Case Else
                Return String.Empty
        End Select
    End Function

End Class
End Namespace
