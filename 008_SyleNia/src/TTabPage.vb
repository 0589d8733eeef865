' Tab page that restyles its font, text color and background from the tab page settings of Estilo
' when AjustaLayOut runs with AutoEstilo true, and can take its Text from a token via ML.Valor.
' After styling itself, it hands its child controls to Estilo.AjustaLayout in the same call, even
' with AutoEstilo off.
Option Explicit On
Imports System.ComponentModel

Public Class TTabPage
    Inherits System.Windows.Forms.TabPage
    Implements ILayOut

#Region "Variáveis"
    Protected bAutoEstilo As Boolean = True
    Protected _sToken As String
#End Region

#Region "Propriedades"
    <Browsable(True), Category("Appearance"), DefaultValue(""), Description("Entre o token com o texto do objeto.")> _
    Public Overloads Property Token As String
        Get
            Return _sToken
        End Get
        Set(value As String)
            _sToken = value
            ' An empty or Nothing token keeps the current Text, and a later change behind the
            ' token is not picked up.
            If value <> String.Empty Then
                Me.Text = TeldeRex.ML.Valor(_sToken)
            End If
        End Set
    End Property

    <Category("Design"), Browsable(True), Description("Indica se o Estilo será utilizado de forma automática")> _
    Public Property AutoEstilo As Boolean
        Get
            AutoEstilo = bAutoEstilo
        End Get
        Set(value As Boolean)
            bAutoEstilo = value
        End Set
    End Property
#End Region

    Public Sub AjustaLayOut() Implements ILayOut.AjustaLayOut
        If bAutoEstilo Then
            Dim nNewStyle As System.Drawing.FontStyle = FontStyle.Regular
            If Estilo.bTabPageBold Then
                ' Each flag is added once onto Regular (0), so Bold plus Italic yields 3, the two
                ' combined.
                nNewStyle += FontStyle.Bold
            End If
            If Estilo.bTabPageItalic Then
                nNewStyle += FontStyle.Italic
            End If
            Me.Font = New Drawing.Font(Estilo.sFont, Estilo.FontSize, nNewStyle)
            Me.ForeColor = Estilo.cTabPageTexto
            Me.BackColor = Estilo.cTabPageFundo
        End If
        Estilo.AjustaLayout(Me.Controls)
    End Sub


End Class
