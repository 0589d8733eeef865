' Tab control whose AjustaLayOut sets BackColor from the Estilo panel background when AutoEstilo
' is true. Whatever that flag is, it then hands its child controls, the tab pages, to
' Estilo.AjustaLayout.
Option Strict On
Option Explicit On
Imports System.ComponentModel

Public Class TTabControl
    Inherits System.Windows.Forms.TabControl
    Implements ILayOut

#Region "Variáveis"
    Protected bAutoEstilo As Boolean = True
#End Region

#Region "Propriedades"
    <Category("Design"), Browsable(True), Description("Indica se o Estilo será utilizado de forma automática")> _
    Public Property AutoEstilo As Boolean
        Get
            Return bAutoEstilo
        End Get
        Set(value As Boolean)
            bAutoEstilo = value
        End Set
    End Property
#End Region

    Public Sub AjustaLayOut() Implements ILayOut.AjustaLayOut
        If bAutoEstilo Then
            Me.BackColor = Estilo.cPanelFundo
        End If

        Estilo.AjustaLayout(Me.Controls)
    End Sub


End Class
