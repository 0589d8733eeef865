''' <summary>
''' Split container that styles its two panels rather than itself: AjustaLayOut gives both Panel1
''' and Panel2 Estilo's panel background when AutoEstilo is on.
''' </summary>
Public Class TSplitContainer
    Inherits System.Windows.Forms.SplitContainer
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
        If bAutoEstilo Then
            Me.Panel1.BackColor = Estilo.cPanelFundo
            Me.Panel2.BackColor = Estilo.cPanelFundo
        End If
        ' Each panel holds its own Controls collection, so both are passed to Estilo, whatever
        ' AutoEstilo is.
        Estilo.AjustaLayout(Me.Panel1.Controls)
        Estilo.AjustaLayout(Me.Panel2.Controls)
    End Sub

End Class
