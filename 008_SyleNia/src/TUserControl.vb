' User control base that, in AjustaLayOut, takes Estilo's form background when AutoEstilo is on
' and then hands its child controls to Estilo.AjustaLayout.
Imports System.ComponentModel
Public Class TUserControl
    Inherits System.Windows.Forms.UserControl
    Implements SyleNia.ILayOut

    <Category("Design"), Browsable(True), Description("Indica se o Estilo será utilizado de forma automática")>
    Public Property AutoEstilo() As Boolean
        Get
            Return bAutoEstilo
        End Get
        Set(ByVal Value As Boolean)
            bAutoEstilo = Value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to True, so styling applies unless turned off in the designer.
    ''' </summary>
    Protected bAutoEstilo As Boolean = True

    Public Sub AjustaLayOut() Implements ILayOut.AjustaLayOut
        If bAutoEstilo Then
            Me.BackColor = Estilo.cFormFundo
        End If
        Estilo.AjustaLayout(Me.Controls)
    End Sub
End Class
