' Defines the list item type and a set of themed WinForms controls that take their colours and
' fonts from the shared Estilo settings. Each control's AjustaLayOut applies the settings only
' while AutoEstilo is on, then always passes its own Controls to Estilo.AjustaLayout, so styling
' cascades to any child that implements ILayOut. TButtonPanelFiltro collapses and expands its
' parent panel. Controls below the collapsed height are hidden, and the button turns the alarm
' colour when a hidden TComboBox, TTextBox or TCheckBox still holds a value. TCheckedListBox shows
' a tooltip for the item under the pointer and finds items by Value or Text.
Imports System.Reflection
Imports System.ComponentModel

''' <summary>
''' Text is shown in list controls because ToString returns it, while Value and the optional Value2
''' carry the data behind the entry.
''' </summary>
Public Class ListItem

    Public Text As String
    Public Value As String
    Public Value2 As Integer?

    Public Sub New(ByVal sTexto As String, ByVal sValor As String)
        Me.Value = sValor
        Me.Text = sTexto
    End Sub

    Public Sub New(ByVal sTexto As String, ByVal sValor As String, ByVal sValor2 As Integer?)
        Me.Value = sValor
        Me.Value2 = sValor2
        Me.Text = sTexto
    End Sub

    ''' <summary>
    ''' Both strings start empty rather than Nothing, so comparisons against them need no null
    ''' checks. Value2 stays Nothing.
    ''' </summary>
    Public Sub New()
        Me.Value = String.Empty
        Me.Text = String.Empty
    End Sub

    Public Overrides Function ToString() As String
        Return Me.Text
    End Function

End Class

Public Class TButton
    Inherits Button
    Implements ILayOut

    Public Sub New()
        MyBase.New()

        bAutoEstilo = True

    End Sub

    Protected _sToken As String

    ''' <summary>
    ''' FontStyle flags are added arithmetically. Regular is 0, Bold is 1 and Italic is 2, so with
    ''' both settings on the style becomes 3, which is Bold and Italic together.
    ''' </summary>
    Public Sub AjustaLayOut() Implements ILayOut.AjustaLayOut

        Dim oStyle As FontStyle

        If bAutoEstilo Then
            oStyle = FontStyle.Regular

            If Estilo.bButtonBold Then
                oStyle = oStyle + FontStyle.Bold
            End If

            If Estilo.bButtonItalic Then
                oStyle = oStyle + FontStyle.Italic
            End If

            Me.BackColor = Estilo.cButtonFundo
            Me.ForeColor = Estilo.cButtonTexto
            Me.Font = New Font(Estilo.sFont, Estilo.FontSize, oStyle)
        End If

        ' This runs even when AutoEstilo is off, so children are still styled by their own
        ' settings.
        Estilo.AjustaLayout(Me.Controls)

    End Sub

    <Category("Appearance")>
    <Browsable(True)>
    <Description("Entre o token com o texto do objeto.")>
    <DefaultValue("")>
    Property Token() As String
        Get
            Return _sToken
        End Get
        Set(ByVal Value As String)
            ' The token is stored first. An empty or Nothing token compares equal to String.Empty
            ' in VB, so Text then keeps its current value.
            _sToken = Value
            If Value <> String.Empty Then
                ' Text is replaced by the value looked up for the token. Changing Text by hand
                ' afterwards does not update Token.
                Me.Text = TeldeRex.ML.Valor(_sToken)
            End If
        End Set
    End Property

    <Category("Design")>
    <Browsable(True)>
    <Description("Indica se o Estilo será utilizado de forma automática")>
    Property AutoEstilo() As Boolean
        Get
            Return bAutoEstilo
        End Get
        Set(ByVal Value As Boolean)
            bAutoEstilo = Value
        End Set
    End Property
    Protected bAutoEstilo As Boolean

End Class

Public Class TButtonPanelFiltro
    Inherits Button
    Implements ILayOut

    Public Sub New()
        MyBase.New()

        ' Text is not set here. The panel logic expects the designer to give the button "+"
        ' (collapsed) or "-" (expanded).
        bAutoEstilo = True
        bExpandir = False

    End Sub

    Protected _sToken As String

    <Category("Design")>
    <Browsable(True)>
    <Description("Indica se o Estilo será utilizado de forma automática")>
    Property AutoEstilo() As Boolean
        Get
            Return bAutoEstilo
        End Get
        Set(ByVal Value As Boolean)
            bAutoEstilo = Value
        End Set
    End Property
    Protected bAutoEstilo As Boolean

    <Category("Design")>
    <Browsable(True)>
    <Description("Expande o botão")>
    Property Expandir() As Boolean
        Get
            Return bExpandir
        End Get
        Set(ByVal Value As Boolean)
            bExpandir = Value
            ' Setting Expandir to True while collapsed runs the click handler, which opens the
            ' panel. Setting it back to False does not collapse the panel.
            If bExpandir AndAlso Me.Text = "+" Then
                TButtonPanelFiltro_Click(Me, Nothing)
            End If
        End Set
    End Property
    Protected bExpandir As Boolean

    Private Sub TButtonPanelFiltro_Click(sender As Object, e As System.EventArgs) Handles Me.Click

        ' This Static local belongs to each button instance and is read only on the first click.
        ' The parent's height at that moment becomes the collapsed height, and every sibling whose
        ' Top lies below it counts as a filter field. Resizing the parent before the first click
        ' changes which fields these are.
        Static _Size As Integer = Me.Parent.Height
        Dim maxheight As Integer = 0
        Dim Alarme As Boolean = False
        If Me.Text = "+" Then
            Me.Text = "-"
            ' The loop is late-bound (Top, visible, height on Object), so it works for any control
            ' in the parent.
            For Each c In Me.Parent.Controls
                If c.Top > _Size Then
                    c.visible = True
                    ' The loop tracks the lowest bottom edge among the revealed controls. For
                    ' example, with _Size 40 and fields at Top 50 (height 20) and Top 80 (height
                    ' 20), maxheight is 100 and the panel grows to 110.
                    If c.top + c.height > maxheight Then
                        maxheight = c.Top + c.height
                    End If
                End If
            Next
            If maxheight = 0 Then
                maxheight = _Size
            Else
                ' Ten pixels of margin are left below the lowest field.
                Me.Parent.Height = maxheight + 10
            End If
        Else
            Me.Text = "+"

            For Each c In Me.Parent.Controls
                If c.Top > _Size Then
                    c.visible = False
                    ' The loop stops checking once one filled field is found, but it keeps hiding
                    ' the remaining controls.
                    If Alarme = False Then
                        ' The full type name is compared as a string, so only these exact classes
                        ' in the SyleNia namespace count. Subclasses or other controls never raise
                        ' the alarm.
                        Select Case c.GetType.ToString
                            Case "SyleNia.TComboBox"
                                If CType(c, TComboBox).SelectedItem IsNot Nothing Then
                                    Alarme = True
                                End If
                            Case "SyleNia.TTextBox"
                                If CType(c, TTextBox).Text <> String.Empty Then
                                    Alarme = True
                                End If
                            Case "SyleNia.TCheckBox"
                                If CType(c, TCheckBox).Checked Then
                                    Alarme = True
                                End If
                        End Select
                    End If

                End If
            Next
            ' Restoring _Size returns the panel to the height it had at the first click.
            Me.Parent.Height = _Size
        End If
        ' When expanding, Alarme is never set, so the button always goes back to the normal
        ' colour.
        If Alarme Then
            Me.BackColor = Estilo.cButtonAlarme
        Else
            Me.BackColor = Estilo.cButtonFundo
        End If

    End Sub

    Public Sub AjustaLayOut() Implements ILayOut.AjustaLayOut

        Dim oStyle As FontStyle
        Dim maxheight As Integer
        Dim visible As Boolean = False

        If bAutoEstilo Then
            oStyle = FontStyle.Regular

            If Estilo.bButtonBold Then
                oStyle = oStyle + FontStyle.Bold
            End If

            If Estilo.bButtonItalic Then
                oStyle = oStyle + FontStyle.Italic
            End If

            Me.BackColor = Estilo.cButtonFundo
            Me.ForeColor = Estilo.cButtonTexto
            Me.Font = New Font(Estilo.sFont, Estilo.FontSize, oStyle)
        End If

        Estilo.AjustaLayout(Me.Controls)

        ' Any exception is swallowed, including the one raised when the button has no Parent yet.
        Try
            'Alteração para apresentar o Painel de filtro visivel caso tenha configuração
            Dim obj = Me.Parent.Controls("pbAtualizar")
            If obj IsNot Nothing Then
                If Me.Text = "+" Then
                    maxheight = Me.Parent.Height
                    For Each ctl As Control In Me.Parent.Controls
                        ' A control reaching below the parent's current height means there are
                        ' hidden fields to reveal. If none do, the expand button is hidden because
                        ' it has nothing to show.
                        If ctl.Top + ctl.Height > maxheight Then
                            visible = True
                            Exit For
                        End If
                    Next
                    If visible = False Then
                        Me.Visible = False
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' This recomputes the alarm colour without toggling the panel, for example after filters are
    ''' set from code.
    ''' </summary>
    Public Sub AjustaStatus()

        Dim Alarme As Boolean = False
        If Me.Text = "+" Then

            For Each c In Me.Parent.Controls
                ' Fields are those lying below pbAtualizar rather than below _Size. A parent
                ' without a pbAtualizar control makes this lookup return Nothing and the access to
                ' Top throw.
                If c.Top > Me.Parent.Controls("pbAtualizar").Top Then
                    If Alarme = False Then
                        Select Case c.GetType.ToString
                            Case "SyleNia.TComboBox"
                                If CType(c, TComboBox).SelectedItem IsNot Nothing Then
                                    Alarme = True
                                End If
                            Case "SyleNia.TTextBox"
                                If CType(c, TTextBox).Text <> String.Empty Then
                                    Alarme = True
                                End If
                            Case "SyleNia.TCheckBox"
                                If CType(c, TCheckBox).Checked Then
                                    Alarme = True
                                End If
                        End Select
                    End If

                End If
            Next

        End If
        ' Unlike the click handler, the colour is left untouched when AutoEstilo is off.
        If Me.bAutoEstilo Then
            If Alarme Then
                Me.BackColor = Estilo.cButtonAlarme
            Else
                Me.BackColor = Estilo.cButtonFundo
            End If
        End If

    End Sub
End Class

Public Class TCheckBox
    Inherits CheckBox
    Implements ILayOut
    Protected _sToken As String


    Public Sub AjustaLayOut() Implements ILayOut.AjustaLayOut

        Dim oStyle As FontStyle

        If bAutoEstilo Then
            ' Only Padrao and Info are handled. Any other value of TipoLayout leaves the font and
            ' colour as they are.
            Select Case TipoLayout
                Case eCheckboxLayout.Padrao
                    oStyle = FontStyle.Regular

                    '' 2014-06-25 - Para atender TrueController com botões
                    If Me.Appearance = Windows.Forms.Appearance.Button Then
                        If Estilo.bButtonBold Then
                            oStyle = oStyle + FontStyle.Bold
                        End If

                        If Estilo.bButtonItalic Then
                            oStyle = oStyle + FontStyle.Italic
                        End If
                    Else
                        If Estilo.bCheckBold Then
                            oStyle = oStyle + FontStyle.Bold
                        End If

                        If Estilo.bCheckItalic Then
                            oStyle = oStyle + FontStyle.Italic
                        End If
                    End If

                    Me.ForeColor = Estilo.cCheckTexto
                    Me.Font = New Font(Estilo.sFont, Estilo.FontSize, oStyle)

                ' Info reuses the info-label font flags and colour. No BackColor is set in either
                ' case.
                Case eCheckboxLayout.Info

                    oStyle = FontStyle.Regular

                    If Estilo.bLabelInfoBold Then
                        oStyle = oStyle + FontStyle.Bold
                    End If

                    If Estilo.bLabelInfoItalic Then
                        oStyle = oStyle + FontStyle.Italic
                    End If

                    Me.Font = New Font(Estilo.sFont, Estilo.FontSize, oStyle)
                    Me.ForeColor = Estilo.cLabelInfoTexto


            End Select
        End If

        Estilo.AjustaLayout(Me.Controls)
    End Sub

    ''' <summary>
    ''' Values are 0 and 2. Value 1 is not defined and falls through the Select Case above.
    ''' </summary>
    Public Enum eCheckboxLayout As Short
        Padrao = 0
        Info = 2
    End Enum

    Private Sub TCheckBox_CheckedChanged(sender As Object, e As System.EventArgs) Handles MyBase.CheckedChanged
        ' Every change sets the flag, including changes made from code. Only the Modified setter
        ' clears it.
        _Modified = True
    End Sub

    Private _Modified As Boolean
    Public Property Modified As Boolean
        Get
            Return _Modified
        End Get
        Set(value As Boolean)
            _Modified = value

        End Set
    End Property

    <Category("Design")>
    <Browsable(True)>
    <Description("Indica se o Estilo será utilizado de forma automática")>
    Property AutoEstilo() As Boolean
        Get
            Return bAutoEstilo
        End Get
        Set(ByVal Value As Boolean)
            bAutoEstilo = Value
        End Set
    End Property
    Protected bAutoEstilo As Boolean

    Public Sub New()
        MyBase.New()

        bAutoEstilo = True
    End Sub

    <Browsable(True)>
    <Category("Appearance")>
    <Description("Entre o token com o texto do objeto.")>
    <DefaultValue("")>
    Property Token() As String
        Get
            Return _sToken
        End Get
        Set(ByVal Value As String)
            _sToken = Value
            If Value <> String.Empty Then
                Me.Text = TeldeRex.ML.Valor(_sToken)

            End If
        End Set
    End Property

    <Category("Design")>
    <Browsable(True)>
    <Description("Indica o estilo do checkbox")>
    Property TipoLayout() As eCheckboxLayout
        Get
            Return nTipoLayout
        End Get
        Set(ByVal Value As eCheckboxLayout)
            nTipoLayout = Value
        End Set
    End Property
    Protected nTipoLayout As eCheckboxLayout = eCheckboxLayout.Padrao

End Class

Public Class TCheckedListBox
    Inherits CheckedListBox
    Implements ILayOut

    Public Sub New()
        MyBase.New()

        bAutoEstilo = True
        oToolTip = New ToolTip()
    End Sub

#Region "Propriedades"
    <Category("Design")>
    <Browsable(True)>
    <Description("Indica se o Estilo será utilizado de forma automática")>
    Property AutoEstilo() As Boolean
        Get
            Return bAutoEstilo
        End Get
        Set(ByVal Value As Boolean)
            bAutoEstilo = Value
        End Set
    End Property
    Protected bAutoEstilo As Boolean


    <Category("Behavior")>
    <Browsable(True)>
    <Description("Indica se o valor do código se existir será visivel ou não")>
    Property CodigoVisivel() As Boolean
        Get
            Return bCodigoVisivel
        End Get
        Set(ByVal Value As Boolean)
            bCodigoVisivel = Value
        End Set
    End Property
    Protected bCodigoVisivel As Boolean = False

#End Region

#Region "Mouse Move"
    Private oToolTip As ToolTip

    Private Sub TCheckedListBox_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove

        'On MouseMove, grab the item under the moving pointer & display its text
        ' A Static local, kept per list, holding the text last shown. SetToolTip runs only
        ' when the text under the pointer changes, not on every mouse move.
        Static texto As String = String.Empty
        Try
            Dim mensagem As String = String.Empty
            If Me.bCodigoVisivel Then
                ' IndexFromPoint is not checked here. When the pointer is over no item it returns
                ' -1, Items.Item(-1) throws, and the catch clears the tooltip. Items must expose
                ' Text and Value, as ListItem does, because the access is late-bound.
                mensagem = String.Format("{0} - {1}", Me.Items.Item(Me.IndexFromPoint(e.X, e.Y)).Text, Me.Items.Item(Me.IndexFromPoint(e.X, e.Y)).Value.ToString)
            Else
                Dim index As Integer = Me.IndexFromPoint(e.X, e.Y)
                ' In this branch an index of -1 leaves mensagem empty, so the tooltip is cleared
                ' through the normal path.
                If index > -1 Then
                    mensagem = Me.Items.Item(index).Text
                End If
            End If
            If mensagem <> texto Then
                texto = mensagem
                oToolTip.SetToolTip(Me, mensagem)
            End If

        Catch ex As Exception
            ' Okay, not a real great catch-all solution, but it works.
            texto = String.Empty
            ' The cached text is reset as well, so the next valid item is shown again.
            oToolTip.SetToolTip(Me, String.Empty)
        End Try

    End Sub
#End Region

    Public Sub AjustaLayOut() Implements ILayOut.AjustaLayOut

        Dim oStyle As FontStyle

        If bAutoEstilo Then
            oStyle = FontStyle.Regular

            If Estilo.bListBold Then
                oStyle = oStyle + FontStyle.Bold
            End If

            If Estilo.bListItalic Then
                oStyle = oStyle + FontStyle.Italic
            End If

            Me.Font = New Font(Estilo.sFont, Estilo.FontSize, oStyle)
            Me.BackColor = Estilo.cListFundo
            Me.ForeColor = Estilo.cListTexto
        End If

        ' Children are processed whatever the value of AutoEstilo.
        Estilo.AjustaLayout(Me.Controls)

    End Sub

    ''' <summary>
    ''' This is a linear scan in index order. With duplicate values the first item wins, and Nothing
    ''' is returned when nothing matches. Every item must be a ListItem: Value is read late-bound
    ''' and the result is cast to ListItem.
    ''' </summary>
    Public Function ListFindByValue(ByVal valor As String) As ListItem

        Dim nPonteiro As Integer
        For nPonteiro = 0 To Me.Items.Count - 1
            If Me.Items.Item(nPonteiro).Value = valor Then
                Return CType(Me.Items.Item(nPonteiro), ListItem)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Works the same way as ListFindByValue, but matches on the displayed Text with an exact,
    ''' case-sensitive comparison.
    ''' </summary>
    Public Function ListFindByText(ByVal valor As String) As ListItem

        Dim nPonteiro As Integer
        For nPonteiro = 0 To Me.Items.Count - 1
            If Me.Items.Item(nPonteiro).Text = valor Then
                Return CType(Me.Items.Item(nPonteiro), ListItem)
            End If
        Next
        Return Nothing
    End Function

End Class
