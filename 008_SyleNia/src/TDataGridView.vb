''' <summary>
''' Grid that, when AjustaLayOut is called and AutoEstilo is on (its default), takes Estilo's grid
''' background and text colors.
''' </summary>
Public Class TDataGridView
    Inherits System.Windows.Forms.DataGridView
    Implements SyleNia.ILayOut

    <System.ComponentModel.Category("Design"),
    System.ComponentModel.Browsable(True),
        System.ComponentModel.Description("Indica se o Estilo será utilizado de forma automática")>
    Public Property AutoEstilo() As Boolean
        Get
            Return bAutoEstilo
        End Get
        Set(ByVal Value As Boolean)
            bAutoEstilo = Value
        End Set
    End Property
    Protected bAutoEstilo As Boolean = True

    Public Sub AjustaLayOut() Implements ILayOut.AjustaLayOut
        If bAutoEstilo Then
            Me.BackColor = Estilo.cDataGridFundo
            Me.ForeColor = Estilo.cDataGridTexto
        End If
        ' Runs even with AutoEstilo off, so child controls are still styled through Estilo.
        Estilo.AjustaLayout(Me.Controls)
    End Sub

End Class
