' Radio button that restyles itself from the shared Estilo settings when AjustaLayOut runs with
' AutoEstilo true, and can take its Text from a token through ML.Valor. Normal appearance uses the
' radio settings; any other appearance, such as Button, uses the button settings and also sets
' BackColor. Child controls go to Estilo.AjustaLayout whether or not AutoEstilo is on.
Option Explicit On
Imports System.ComponentModel

Public Class TRadioButton
    Inherits System.Windows.Forms.RadioButton
    Implements ILayOut

#Region "Variáveis"
    Protected _sToken As String
    Protected bAutoEstilo As Boolean = True
#End Region

#Region "Propriedades"
    <Category("Design"), Browsable(True), Description("Indica se o Estilo será utilizado de forma automática")> _
    Public Property AutoEstilo As Boolean
        Get
            AutoEstilo = bAutoEstilo
        End Get
        Set(value As Boolean)
            bAutoEstilo = value
        End Set
    End Property

    <Browsable(True), Category("Appearance"), DefaultValue(""), Description("Entre o token com o texto do objeto.")> _
    Public Overloads Property Token As String
        Get
            Return _sToken
        End Get
        Set(value As String)
            _sToken = value
            ' Nothing compares equal to String.Empty in Visual Basic, so an empty or Nothing token
            ' leaves Text unchanged. Text is looked up only here and is not refreshed later.
            If value <> String.Empty Then
                Me.Text = TeldeRex.ML.Valor(_sToken)
            End If
        End Set
    End Property

#End Region

    Public Sub AjustaLayOut() Implements ILayOut.AjustaLayOut
        If bAutoEstilo Then
            Dim nNewStyle As System.Drawing.FontStyle = FontStyle.Regular
            If Me.Appearance = Windows.Forms.Appearance.Normal Then
                If Estilo.bRadioBold Then
                    ' Regular is 0, Bold 1 and Italic 2, and each flag is added at most once, so
                    ' the sum equals the combined flags: both on gives 3.
                    nNewStyle += FontStyle.Bold
                End If
                If Estilo.bRadioItalic Then
                    nNewStyle += FontStyle.Italic
                End If
                Me.ForeColor = Estilo.cRadioTexto
            Else
                If Estilo.bButtonBold Then
                    nNewStyle += FontStyle.Bold
                End If
                If Estilo.bButtonItalic Then
                    nNewStyle += FontStyle.Italic
                End If
                Me.BackColor = Estilo.cButtonFundo
                Me.ForeColor = Estilo.cButtonTexto
            End If
            Me.Font = New Drawing.Font(Estilo.sFont, Estilo.FontSize, nNewStyle)
        End If
        Estilo.AjustaLayout(Me.Controls)
    End Sub

End Class
