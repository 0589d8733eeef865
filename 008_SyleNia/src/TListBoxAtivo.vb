' List box that draws its own items so that ListItemAtivo entries whose Ativo is not True,
' including a null Ativo, appear gray; other items get black text, or white text when selected.
Imports System.Windows.Forms
Imports System.Drawing
Public Class TListBoxAtivo
    Inherits SyleNia.TListBox

    Public Sub New()
        MyBase.New()
        Me.DrawMode = DrawMode.OwnerDrawFixed 'se não copiar para o designer
    End Sub
    Private Sub TListBoxAtivo_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles Me.DrawItem
        Dim retCor As Color = IIf((e.State And DrawItemState.Selected) = DrawItemState.Selected, Color.White, Color.Black)
        e.DrawBackground()
        ' DrawItem can be raised with an index outside the item list, such as -1; then only the
        ' background and focus rectangle are drawn.
        If e.Index < Me.Items.Count And e.Index >= 0 Then
            If TypeOf Me.Items(e.Index) Is ListItemAtivo AndAlso Not CType(Me.Items(e.Index), ListItemAtivo).Ativo.GetValueOrDefault(False) Then
                retCor = Color.Gray
            End If
            Using corBrush As New SolidBrush(retCor)
                e.Graphics.DrawString(Me.Items(e.Index).ToString, e.Font, corBrush, e.Bounds.X, e.Bounds.Y)
            End Using
        End If
        e.DrawFocusRectangle()
    End Sub
End Class
