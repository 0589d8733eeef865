Public Class Equipe

    Public Property Display As String
    Public Property Value As String

    ''' <summary>
    ''' The Integer value is converted to text when it is stored in the String Value property.
    ''' </summary>
    Public Sub New(value As Integer, display As String)
        Me.Value = value
        Me.Display = display
    End Sub

    Public Shared Function FetchAll() As ComponentModel.BindingList(Of Equipe)

        ' A temporary ListBox only receives the teams loaded from the data warehouse.
        Dim oListBox As New ListBox
        BOEquipe.CarregaListaAK1(oListBox, Nothing, 0, Nothing, eDatabases.DataWarehouse)

        Return PopulaBindingList(oListBox)

    End Function

    Public Shared Function PopulaBindingList(oList As ListBox) As ComponentModel.BindingList(Of Equipe)

        Dim mResult As New ComponentModel.BindingList(Of Equipe)

        ' Every item must be a SyleNia.ListItem, or the loop fails on the cast; an empty list gives
        ' an empty result.
        For Each o As SyleNia.ListItem In oList.Items
            mResult.Add(New Equipe(o.Value, o.Text))
        Next

        Return mResult

    End Function

End Class
