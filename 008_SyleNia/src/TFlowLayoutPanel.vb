''' <summary>
''' Flow panel that, in AjustaLayOut, takes Estilo's panel background when AutoEstilo is on, which
''' it is by default.
''' </summary>
Public Class TFlowLayoutPanel
    Inherits System.Windows.Forms.FlowLayoutPanel
    Implements SyleNia.ILayOut

    <System.ComponentModel.Category("Design"), _
    System.ComponentModel.Browsable(True), _
        System.ComponentModel.Description("Indica se o Estilo será utilizado de forma automática")> _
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
        If bAutoEstilo Then Me.BackColor = Estilo.cPanelFundo
        ' Called whatever AutoEstilo is, so the panel's children are styled even when the panel
        ' keeps its own color.
        Estilo.AjustaLayout(Me.Controls)
    End Sub
End Class
