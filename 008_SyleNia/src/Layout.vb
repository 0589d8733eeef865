' Windows Forms controls are subclassed here so that one call to AjustaLayOut restyles them from
' the settings read off Estilo, and Token properties turn a key into display text through
' ML.Valor. Each styling method applies font and colours only while AutoEstilo is true. It then
' always hands its own Controls collection to Estilo.AjustaLayout, so children are still processed
' when the control keeps its own look. The combo and list boxes add lookups over items that expose
' Value and Text, and the combo box adds an optional owner-drawn separator line and a drop-down
' that opens on focus. The form can apply a UI culture on load and keep trying to move focus onto
' a chosen control, and a tool strip item wraps a date picker and relays its changes.
Imports TeldeRex
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Drawing



''' <summary>
''' Combo box whose items are expected to be ListItem objects; lookups, validation and drawing read
''' their Value and Text members through late binding, so an item lacking them fails at run time.
''' </summary>
Public Class TComboBox
    Inherits ComboBox
    Implements ILayOut

    ''' <summary>
    ''' Defaults to True, so a new control takes the shared style unless AutoEstilo is turned off;
    ''' within this class only AjustaLayOut reads it.
    ''' </summary>
    Protected bAutoEstilo As Boolean = True

    Public Sub New()
    End Sub


    ''' <summary>
    ''' Declared WithEvents, so assigning a new Timer moves the Tick handler onto it and assigning
    ''' Nothing detaches it; it holds a timer only between focus arriving and the first tick.
    ''' </summary>
    Protected WithEvents oTimerDropDown As Timer
    ''' <summary>
    ''' Index of the item that gets a separator line above its text; Nothing means no separator and
    ''' normal system drawing.
    ''' </summary>
    Protected nSeparador As Integer?
    Public Property Separador As Integer?
        Get
            Return nSeparador
        End Get
        Set(ByVal value As Integer?)
            ' Switching to OwnerDrawFixed is what makes DrawItem, and so CustomDrawItem, run at
            ' all; clearing the index hands drawing back to the system.
            nSeparador = value
            If nSeparador Is Nothing Then
                DrawMode = Windows.Forms.DrawMode.Normal
            Else
                DrawMode = Windows.Forms.DrawMode.OwnerDrawFixed
            End If
        End Set
    End Property

    <Category("Design"), Browsable(True), Description("Indica se o Estilo será utilizado de forma automática")> _
        Public Property AutoEstilo() As Boolean
        Get
            Return bAutoEstilo
        End Get
        Set(ByVal value As Boolean)
            bAutoEstilo = value
        End Set
    End Property

    ''' <summary>
    ''' Style arithmetic: FontStyle.Regular is 0, Bold 1 and Italic 2, so with both flags set the
    ''' sum is 3, the same as Bold Or Italic. Each flag is added at most once, so the sum never
    ''' carries into another bit.
    ''' </summary>
    Public Sub AjustaLayOut() Implements ILayOut.AjustaLayOut
        If bAutoEstilo Then
            Dim FonteEstilo As Drawing.FontStyle = FontStyle.Regular
            If Estilo.bComboBold Then FonteEstilo += FontStyle.Bold
            If Estilo.bComboItalic Then FonteEstilo += FontStyle.Italic
            Font = New Font(Estilo.sFont, Estilo.FontSize, FonteEstilo)
            BackColor = Estilo.cComboFundo
            ForeColor = Estilo.cComboTexto
        End If
        Estilo.AjustaLayout(Controls)
    End Sub

    '===============================================================================================================
    '\\
    '\\ ComboFindByValue
    '\\
    '\\ Procura um valor no combo e retorna o item encontrado
    '\\
    '\\ Parametros: valor --> Valor que será procurado (somente TEXTO)
    '\\
    '\\ Retorno    : O objeto ListItem com o registro encontrado
    '\\
    '===============================================================================================================
    Public Function ComboFindByValue(ByVal valor As String) As ListItem
        Dim I As Integer
        ' Linear scan returning the first item whose Value equals the argument, in item order;
        ' later duplicates are never reached, and Nothing comes back when nothing matches or the
        ' list is empty.
        For I = 0 To Items.Count - 1
            If Items(I).Value = valor Then
                Return Items(I)
            End If
        Next I
        Return Nothing
    End Function '//ComboFindByValue

    ''' <summary>
    ''' Copies each item into a (Value, Text) pair in list order; the For Each converts every item
    ''' to ListItem, so any other item type raises InvalidCastException.
    ''' </summary>
    Public Function GetValues() As List(Of Tuple(Of String, String))
        Dim Lista As New List(Of Tuple(Of String, String))
        For Each item As ListItem In Items
            Lista.Add(New Tuple(Of String, String)(item.Value, item.Text))
        Next
        Return Lista
    End Function

    '===============================================================================================================
    '\\
    '\\ ComboFindByText
    '\\
    '\\ Procura um texto no combo e retorna o item encontrado
    '\\
    '\\ Parametros: valor --> Texto que será procurado
    '\\
    '\\ Retorno    : O objeto ListItem com o registro encontrado
    '\\
    '===============================================================================================================
    Public Function ComboFindByText(ByVal valor As String) As ListItem
        Dim I As Integer
        ' Same first-match scan as ComboFindByValue but on Text, with exact equality and no
        ' normalising; ComboFindByTextInsensitive is the normalising variant.
        For I = 0 To Items.Count - 1
            If Items(I).Text = valor Then
                Return Items(I)
            End If
        Next I
        Return Nothing
    End Function

    Public Function ComboFindByTextInsensitive(ByVal valor As String) As ListItem
        ' Both the search text and each item's Text pass through Utils.TextoNormalizado before the
        ' = test, so what counts as a match depends entirely on that function's output.
        Dim sSearch As String = Utils.TextoNormalizado(valor)
        Dim enItems As List(Of ListItem)
        ' Null items and items with null Text are filtered out before normalising, so they never
        ' reach TextoNormalizado; Cast(Of ListItem) still throws if any item is of another type.
        enItems = (From x In Items.Cast(Of ListItem)().ToList Where Not x Is Nothing AndAlso Not x.Text Is Nothing AndAlso Utils.TextoNormalizado(x.Text) = sSearch).ToList
        ' Every item is scanned even after a match; only the first one in list order is returned,
        ' and Nothing when there is none.
        If enItems.Count > 0 Then
            Return enItems.First
        Else
            Return Nothing
        End If
    End Function '//ComboFindByTextInsensitive

    ''' <summary>
    ''' Opening the list is deferred to a 5 ms timer tick instead of setting DroppedDown here, so
    ''' the focus change completes before the drop-down appears.
    ''' </summary>
    Private Sub TComboBox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.GotFocus
        Try
            If Not DroppedDown Then
                ' Any pending timer is stopped before it is replaced; reassigning the WithEvents
                ' field also unhooks the old one, so rapid focus changes still lead to a single
                ' drop-down.
                If Not oTimerDropDown Is Nothing Then
                    oTimerDropDown.Stop()
                End If
                oTimerDropDown = New Timer
                With oTimerDropDown
                    .Interval = 5
                    .Enabled = True
                    .Start()
                End With
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Rejects free text that is not an item. Non-empty Text without an exact ComboFindByText match
    ''' beeps, sets Cancel so focus stays here, and blanks the text, while a match becomes the
    ''' SelectedItem. Example: with items Azul and Verde, typing Az finds nothing, so the box beeps,
    ''' keeps focus and empties.
    ''' </summary>
    Private Sub TComboBox_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Validating
        If Text <> String.Empty Then
            Dim ComboItem As ListItem

            ComboItem = ComboFindByText(Text)
            If ComboItem Is Nothing Then
                Beep()
                e.Cancel = True
                Text = String.Empty
            Else
                SelectedItem = ComboItem
            End If
        Else
            ' An empty box clears the selection so SelectedIndex and Text agree.
            SelectedIndex = -1
        End If
    End Sub

    '===============================================================================================================
    '\\
    '\\ CustomDrawItem
    '\\
    '\\ Desenha linha separadora quando necessário
    '\\
    '===============================================================================================================
    Protected Sub CustomDrawItem(ByVal sender As Object, ByVal e As DrawItemEventArgs) Handles Me.DrawItem
        ' Index -1 comes with a draw request that has no item, such as the edit area of an empty
        ' box; nothing is painted then.
        If e.Index <> -1 Then
            Dim Grafico As Graphics = e.Graphics
            ' Worked offsets: text normally starts at Bounds.Y + 2. On the separator item the
            ' black line is drawn at Y + 1 across the full width and the text moves to Y + 3,
            ' leaving one pixel between them.
            Dim nYPos As Integer = e.Bounds.Location.Y + 1
            e.DrawBackground()
            If Not (nSeparador Is Nothing) AndAlso e.Index = nSeparador.Value Then
                Dim pen As New Pen(Color.Black, 1)
                pen.DashStyle = Drawing2D.DashStyle.Solid
                Grafico.DrawLine(pen, e.Bounds.Location.X, nYPos, e.Bounds.Location.X + e.Bounds.Width, nYPos)
                pen.Dispose()
                nYPos += 1
            End If

            ' The selected state uses the shared SystemBrushes.HighlightText brush, which must not
            ' be disposed, while any other state creates a brush in the item's ForeColor that is
            ' disposed after drawing; the two State tests must stay in step.
            Dim oBrush As Brush
            If (e.State And DrawItemState.Selected) = DrawItemState.Selected Then
                oBrush = SystemBrushes.HighlightText
            Else
                oBrush = New SolidBrush(e.ForeColor)
            End If
            ' sender.items is resolved by late binding on the combo box that raised the event, and
            ' the item's Text is drawn from the left edge of its bounds.
            Grafico.DrawString(sender.items(e.Index).Text, e.Font, oBrush, e.Bounds.Left, nYPos + 1)
            If (e.State And DrawItemState.Selected) <> DrawItemState.Selected Then
                oBrush.Dispose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stops the timer and clears the field before opening the list, so the drop-down is attempted
    ''' once per focus; if the list is already open by then, nothing changes. Errors are swallowed.
    ''' </summary>
    Private Sub oTimerDropDown_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles oTimerDropDown.Tick
        Try
            oTimerDropDown.Stop()
            oTimerDropDown = Nothing
            If Not DroppedDown Then
                DroppedDown = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns a new array of the current items in order, each converted to ListItem; later
    ''' additions or removals in Items do not change the returned array.
    ''' </summary>
    Public Function CriaArrayItems() As ListItem()

        Dim aItens As New System.Collections.Generic.List(Of ListItem)
        For Each oItem As ListItem In Items
            aItens.Add(oItem)
        Next
        Return aItens.ToArray()

    End Function

End Class

''' <summary>
''' Data grid that takes only its colours from the style, not a font.
''' </summary>
Public Class TDataGrid
    Inherits DataGrid
    Implements ILayOut

    Protected bAutoEstilo As Boolean = True
    Public Sub New()
    End Sub

    <Category("Design"), Browsable(True), Description("Indica se o Estilo será utilizado de forma automática")> _
        Public Property AutoEstilo() As Boolean
        Get
            Return bAutoEstilo
        End Get
        Set(ByVal value As Boolean)
            bAutoEstilo = value
        End Set
    End Property

    Public Sub AjustaLayOut() Implements ILayOut.AjustaLayOut
        If bAutoEstilo Then
            BackColor = Estilo.cDataGridFundo
            ForeColor = Estilo.cDataGridTexto
        End If
        Estilo.AjustaLayout(Controls)
    End Sub

End Class

''' <summary>
''' Base form that sets a fixed icon from resources, styles itself on Load, optionally applies a UI
''' culture, and can move focus to a chosen control after a delay.
''' </summary>
Public Class TForm
    Inherits System.Windows.Forms.Form
    Implements ILayOut

    Protected bAutoEstilo As Boolean = True

    Public Sub New()
        Icon = My.Resources.true_LifeStar_9
    End Sub

    ''' <summary>
    ''' Culture name such as pt-BR. It is read only in TForm_Load, so setting it after the form has
    ''' loaded has no effect.
    ''' </summary>
    Protected _Culture As String
    <Category("Runtime"), Browsable(True), Description("Indica a cultura da thread do form")> _
    Public Property Culture As String
        Get
            Return _Culture
        End Get
        Set(value As String)
            _Culture = value
        End Set
    End Property

    <Category("Design"), Browsable(True), Description("Indica se o Estilo será utilizado de forma automática")> _
    Public Property AutoEstilo() As Boolean
        Get
            Return bAutoEstilo
        End Get
        Set(ByVal value As Boolean)
            bAutoEstilo = value
        End Set
    End Property

    '*** Token da informação que será atualizada após o carregamento do objeto
    Protected _sToken As String
    <Browsable(True), Category("Appearance"), DefaultValue(""), Description("Entre o token com o texto do objeto.")> _
    Public Property Token() As String
        Get
            Return _sToken
        End Get
        Set(ByVal value As String)
            ' Text is refreshed from ML.Valor at the moment the token is set, even when the token
            ' is Nothing or empty, and is not re-read afterwards.
            _sToken = value
            Text = ML.Valor(_sToken)
        End Set
    End Property


    ''' <summary>
    ''' Polls every 100 ms until _FocusControl actually has focus; a control that cannot take focus
    ''' yet, for example while hidden or disabled, keeps the timer running.
    ''' </summary>
    Protected _FocusTimer As Timer
    Protected _FocusControl As Control = Nothing
    Public Property FocusOnControl As Control
        Get
            Return _FocusControl
        End Get
        Set(value As Control)
            ' Each assignment, including Nothing, stops and disposes any previous timer and starts
            ' a new one; with a Nothing target, the first tick shuts the timer down.
            _FocusControl = value
            If _FocusTimer IsNot Nothing Then
                _FocusTimer.Stop()
                _FocusTimer.Dispose()
            End If
            _FocusTimer = New Timer
            With _FocusTimer
                .Interval = 100
                AddHandler .Tick, New EventHandler(AddressOf SetFocusOnControl)
                .Enabled = True
                .Start()
            End With

        End Set
    End Property

    Public Sub AjustaLayOut() Implements ILayOut.AjustaLayOut
        If bAutoEstilo Then
            BackColor = Estilo.cFormFundo
        End If
        Estilo.AjustaLayout(Controls)
    End Sub

    ''' <summary>
    ''' Timer handler with two outcomes. An unfocused target gets Focus(), and the timer is torn
    ''' down only when that call reports success; a missing or already focused target tears it down
    ''' at once. Failures are swallowed, so a tick never raises an error on the UI thread.
    ''' </summary>
    Private Sub SetFocusOnControl(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If Not _FocusControl Is Nothing AndAlso Not _FocusControl.Focused Then
                If _FocusControl.Focus() Then
                    _FocusTimer.Stop()
                    _FocusTimer.Enabled = False
                    _FocusTimer.Dispose()
                    _FocusTimer = Nothing
                    _FocusControl = Nothing
                End If
            ElseIf _FocusControl Is Nothing OrElse _FocusControl.Focused Then
                _FocusTimer.Stop()
                _FocusTimer.Enabled = False
                _FocusTimer.Dispose()
                _FocusTimer = Nothing
                _FocusControl = Nothing
            End If
        Catch ex As Exception
            ex = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Styling runs first, and the culture is then assigned to CurrentUICulture of the current
    ''' thread only. An unknown culture name makes CultureInfo throw, and the Catch rethrows, so the
    ''' load fails.
    ''' </summary>
    Private Sub TForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            AjustaLayOut()

            If _Culture IsNot Nothing Then
                Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo(_Culture)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub
End Class

''' <summary>
''' Button that is shown only when a help file exists under a HELP folder beside the executable;
''' clicking it starts that file.
''' </summary>
Public Class THelpButton
    Inherits TButton

    <Browsable(True), Category("Appearance"), DefaultValue(""), Description("Entre o token com o texto do objeto.")> _
    Public Property HelpPage As String
        Get
            Return _sHelpPage
        End Get
        Set(value As String)
            ' Example: HelpPage index.htm yields <executable folder>\HELP\index.htm. Nothing
            ' compares equal to String.Empty in VB, so both clear the path.
            _sHelpPage = value
            If value = String.Empty Then
                _HTMLFile = String.Empty
            Else
                _HTMLFile = IO.Path.Combine(IO.Path.GetDirectoryName(Application.ExecutablePath), "HELP", _sHelpPage)
            End If
        End Set
    End Property

    Private _sHelpPage As String
    Private _HTMLFile As String = String.Empty

    ''' <summary>
    ''' Not marked Overrides, so this version runs only when called through a THelpButton reference.
    ''' It sets the fixed token, then shows the button and applies the base styling only when the
    ''' built path exists, and hides it otherwise. The existence check happens here, so a file added
    ''' later is noticed only on the next call.
    ''' </summary>
    Public Sub AjustaLayOut()
        Token = "WAjuda"
        If _HTMLFile <> String.Empty Then
            If IO.File.Exists(_HTMLFile) Then
                Visible = True
                MyBase.AjustaLayOut()
            Else
                Visible = False
            End If
        Else
            Visible = False
        End If
    End Sub

    Private Sub THelpButton_Click(sender As Object, e As EventArgs) Handles Me.Click
        Try
            ' Process.Start is given the help file path; any failure, including an empty path, is
            ' shown in a message box with the full exception text.
            Process.Start(_HTMLFile)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
End Class

''' <summary>
''' Label whose font and colour come from one of three style groups chosen by TipoLayout.
''' </summary>
Public Class TLabel
    Inherits Label
    Implements ILayOut

    ''' <summary>
    ''' Defaults to Label, so a label that never sets TipoLayout gets the plain label style.
    ''' </summary>
    Protected nTipoLayout As eLabelLayout = eLabelLayout.Label
    Protected _sToken As String
    Protected bAutoEstilo As Boolean = True

    <Browsable(True), Category("Appearance"), DefaultValue(""), Description("Entre o token com o texto do objeto.")> _
            Public Property Token() As String
        Get
            Return _sToken
        End Get
        Set(ByVal value As String)
            _sToken = value
            ' An empty or Nothing token leaves the current Text untouched instead of replacing it
            ' with a lookup.
            If value <> String.Empty Then
                Text = ML.Valor(_sToken)
            End If
        End Set
    End Property

    <Category("Design"), Browsable(True), Description("Indica o estilo do label")> _
    Public Property TipoLayout() As eLabelLayout
        Get
            Return nTipoLayout
        End Get
        Set(ByVal value As eLabelLayout)
            nTipoLayout = value
        End Set
    End Property

    Public Sub AjustaLayOut() Implements ILayOut.AjustaLayOut
        If bAutoEstilo Then
            Dim FonteEstilo As Drawing.FontStyle
            ' Info uses its own flags and colour. Label and Title share one font rule with their
            ' Panel variants and differ only in the colour picked by the inner If, such as
            ' cLabelPanel instead of cLabelTexto. Any other TipoLayout value falls through and
            ' changes nothing.
            Select Case TipoLayout
                Case eLabelLayout.Info
                    FonteEstilo = FontStyle.Regular
                    If Estilo.bLabelInfoBold Then FonteEstilo += FontStyle.Bold
                    If Estilo.bLabelInfoItalic Then FonteEstilo += FontStyle.Italic
                    Font = New Font(Estilo.sFont, Estilo.FontSize, FonteEstilo)
                    ForeColor = Estilo.cLabelInfoTexto
                Case eLabelLayout.Label, eLabelLayout.LabelPanel
                    FonteEstilo = FontStyle.Regular
                    If Estilo.bLabelBold Then FonteEstilo += FontStyle.Bold
                    If Estilo.bLabelItalic Then FonteEstilo += FontStyle.Italic
                    Font = New Font(Estilo.sFont, Estilo.FontSize, FonteEstilo)
                    If TipoLayout = eLabelLayout.Label Then
                        ForeColor = Estilo.cLabelTexto
                    Else
                        ForeColor = Estilo.cLabelPanel
                    End If
                Case eLabelLayout.Title, eLabelLayout.TitlePanel
                    FonteEstilo = FontStyle.Regular
                    If Estilo.bLabelTitleBold Then FonteEstilo += FontStyle.Bold
                    If Estilo.bLabelTitleItalic Then FonteEstilo += FontStyle.Italic
                    Font = New Font(Estilo.sFont, Estilo.FontSize, FonteEstilo)
                    If TipoLayout = eLabelLayout.Title Then
                        ForeColor = Estilo.cLabelTitleTexto
                    Else
                        ForeColor = Estilo.cLabelTitlePanel
                    End If
            End Select
        End If
        Estilo.AjustaLayout(Controls)
    End Sub

    <Category("Design"), Browsable(True), Description("Indica se o Estilo será utilizado de forma automática")> _
        Public Property AutoEstilo() As Boolean
        Get
            Return bAutoEstilo
        End Get
        Set(ByVal value As Boolean)
            bAutoEstilo = value
        End Set
    End Property

End Class

''' <summary>
''' List box that shows the hovered item's text as a tooltip and offers ListItem lookups by Value or
''' Text.
''' </summary>
Public Class TListBox
    Inherits ListBox
    Implements ILayOut

    Protected bAutoEstilo As Boolean = True

    <Category("Design"), Browsable(True), Description("Indica se o Estilo será utilizado de forma automática")> _
        Public Property AutoEstilo() As Boolean
        Get
            Return bAutoEstilo
        End Get
        Set(ByVal value As Boolean)
            bAutoEstilo = value
        End Set
    End Property

    Public Sub New()
        oToolTip = New ToolTip
    End Sub

    ''' <summary>
    ''' Created once per list in the constructor and reused for every mouse move.
    ''' </summary>
    Private oToolTip As ToolTip
    Private Sub TListBox_MouseMove(sender As Object, e As MouseEventArgs) Handles MyBase.MouseMove
        Try
            ' IndexFromPoint yields a negative value (NoMatches) when the pointer is not over an
            ' item, and the tooltip is then cleared.
            Dim Index As Integer = IndexFromPoint(e.X, e.Y)
            If Not Index < 0 Then
                ' The tooltip is reset only when the hovered text changes, so moving within one
                ' item does not restart it. Example: moving from item A to item B calls SetToolTip
                ' once, with B's text.
                If sAtual <> Items(Index).Text Then
                    sAtual = Items(Index).Text
                    oToolTip.SetToolTip(Me, sAtual)
                End If
            Else
                sAtual = Nothing
                oToolTip.SetToolTip(Me, String.Empty)
            End If
        Catch ex As Exception
            ' Any error, such as an item without a Text member under late binding, also clears the
            ' tooltip and the cached text.
            sAtual = Nothing
            oToolTip.SetToolTip(Me, String.Empty)
        End Try
    End Sub

    ''' <summary>
    ''' Text currently in the tooltip; it is Nothing after the pointer leaves the items, so
    ''' re-entering any item sets the tooltip again.
    ''' </summary>
    Private sAtual As String

    Public Sub AjustaLayOut() Implements ILayOut.AjustaLayOut
        ' Same style pattern as the combo box, read from the bList and cList settings.
        If bAutoEstilo Then
            Dim FonteEstilo As Drawing.FontStyle = FontStyle.Regular
            If Estilo.bListBold Then FonteEstilo += FontStyle.Bold
            If Estilo.bListItalic Then FonteEstilo += FontStyle.Italic
            Font = New Font(Estilo.sFont, Estilo.FontSize, FonteEstilo)
            BackColor = Estilo.cListFundo
            ForeColor = Estilo.cListTexto
        End If
        Estilo.AjustaLayout(Controls)
    End Sub

    '===============================================================================================================
    '\\
    '\\ ListFindByValue
    '\\
    '\\ Procura um valor na lista e retorna o item encontrado
    '\\
    '\\ Parametros: valor --> Valor que será procurado (somente TEXTO)
    '\\
    '\\ Retorno    : O objeto ListItem com o registro encontrado
    '\\
    '===============================================================================================================
    Public Function ListFindByValue(ByVal valor As String) As ListItem
        Dim I As Integer
        ' Linear first-match scan on Value; returns Nothing for an empty list or when nothing
        ' matches.
        For I = 0 To Items.Count - 1
            If Items(I).Value = valor Then
                Return Items(I)
            End If
        Next I
        Return Nothing
    End Function '//ListFindByValue

    '===============================================================================================================
    '\\
    '\\ ListFindByText
    '\\
    '\\ Procura um texto na lista e retorna o item encontrado
    '\\
    '\\ Parametros: valor --> Texto que será procurado
    '\\
    '\\ Retorno    : O objeto ListItem com o registro encontrado
    '\\
    '===============================================================================================================
    Public Function ListFindByText(ByVal valor As String) As ListItem
        Dim I As Integer
        ' Same scan on Text, with exact equality.
        For I = 0 To Items.Count - 1
            If Items(I).Text = valor Then
                Return Items(I)
            End If
        Next I
        Return Nothing
    End Function

End Class

Public Class TListView
    Inherits ListView
    Implements ILayOut

    Protected bAutoEstilo As Boolean = True

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Passes straight through to the protected DoubleBuffered, so a designer or caller can switch
    ''' double buffering on, which reduces flicker when many rows repaint.
    ''' </summary>
    <Category("Design"), Browsable(True), Description("")> _
        Public Property BufferDuplo() As Boolean
        Get
            Return MyBase.DoubleBuffered
        End Get
        Set(ByVal value As Boolean)
            MyBase.DoubleBuffered = value
        End Set
    End Property

    <Category("Design"), Browsable(True), Description("Indica se o Estilo será utilizado de forma automática")> _
        Public Property AutoEstilo() As Boolean
        Get
            Return bAutoEstilo
        End Get
        Set(ByVal value As Boolean)
            bAutoEstilo = value
        End Set
    End Property

    Public Sub AjustaLayOut() Implements ILayOut.AjustaLayOut
        If bAutoEstilo Then
            Dim FonteEstilo As Drawing.FontStyle = FontStyle.Regular
            If Estilo.bListViewBold Then FonteEstilo += FontStyle.Bold
            If Estilo.bListViewItalic Then FonteEstilo += FontStyle.Italic
            Font = New Font(Estilo.sFont, Estilo.FontSize, FonteEstilo)
            BackColor = Estilo.cListViewFundo
            ForeColor = Estilo.cListViewTexto
        End If
        Estilo.AjustaLayout(Controls)
    End Sub

End Class

''' <summary>
''' Menu item whose Text is resolved from a token when Token is set; unlike most classes here, it
''' does not implement ILayOut.
''' </summary>
Public Class TMenuItem
    Inherits ToolStripMenuItem

    Protected bAutoEstilo As Boolean = True
    Public Sub New()
    End Sub

    <Category("Design"), Browsable(True), Description("Indica se o Estilo será utilizado de forma automática")> _
        Public Property AutoEstilo() As Boolean
        Get
            Return bAutoEstilo
        End Get
        Set(ByVal value As Boolean)
            bAutoEstilo = value
        End Set
    End Property

    '*** Token da informação que será atualizada após o carregamento do objeto
    Protected _sToken As String
    <Browsable(True), Category("Appearance"), DefaultValue(""), Description("Entre o token com o texto do objeto.")> _
            Public Property Token() As String
        Get
            Return _sToken
        End Get
        Set(ByVal value As String)
            _sToken = value
            Text = ML.Valor(_sToken)

        End Set
    End Property


End Class

''' <summary>
''' Numeric box styled from the bText and cText settings rather than a group of its own.
''' </summary>
Public Class TNumericUpDown
    Inherits NumericUpDown
    Implements ILayOut

    Protected bAutoEstilo As Boolean = True

    Public Sub New()
    End Sub

    <Category("Design"), Browsable(True), Description("Indica se o Estilo será utilizado de forma automática")> _
        Public Property AutoEstilo() As Boolean
        Get
            Return bAutoEstilo
        End Get
        Set(ByVal value As Boolean)
            bAutoEstilo = value
        End Set
    End Property

    Public Sub AjustaLayOut() Implements ILayOut.AjustaLayOut
        If bAutoEstilo Then
            Dim FonteEstilo As Drawing.FontStyle = FontStyle.Regular
            If Estilo.bTextBold Then FonteEstilo += FontStyle.Bold
            If Estilo.bTextItalic Then FonteEstilo += FontStyle.Italic
            Font = New Font(Estilo.sFont, Estilo.FontSize, FonteEstilo)

            BackColor = Estilo.cTextFundo
            ForeColor = Estilo.cTextTexto
        End If
        Estilo.AjustaLayout(Controls)
    End Sub

End Class

''' <summary>
''' Tool strip item that hosts a FlowLayoutPanel holding a DateTimePicker; the attribute offers the
''' item in the designer for ToolStrip only.
''' </summary>
<System.Windows.Forms.Design.ToolStripItemDesignerAvailability(System.Windows.Forms.Design.ToolStripItemDesignerAvailability.ToolStrip)> _
Public Class DateTimePickerToolStripItem
    Inherits ToolStripControlHost

    Private Panel As FlowLayoutPanel
    Private DtPick As DateTimePicker

    Public Sub New()
        MyBase.New(New FlowLayoutPanel())

        ' The panel is the hosted control, so ToolStripControlHost sizes and paints it; the picker
        ' sits inside it, and its ValueChanged is hooked here once.
        Me.Panel = Me.Control
        Me.Panel.BackColor = Color.Transparent

        If DtPick Is Nothing Then
            DtPick = New DateTimePicker()
            AddHandler DtPick.ValueChanged, AddressOf DtPick_ValueChanged
        End If
        Me.Panel.Controls.Add(DtPick)

    End Sub

    ''' <summary>
    ''' Format, CustomFormat and Value forward to the inner picker, so they read and write its state
    ''' directly.
    ''' </summary>
    Public Property Format As DateTimePickerFormat
        Get
            Return DtPick.Format
        End Get
        Set(value As DateTimePickerFormat)
            DtPick.Format = value
        End Set
    End Property

    Public Property CustomFormat As String
        Get
            Return DtPick.CustomFormat
        End Get
        Set(value As String)
            DtPick.CustomFormat = value
        End Set
    End Property

    Public Property Value As Date
        Get
            Return DtPick.Value
        End Get
        Set(value As Date)
            DtPick.Value = value
        End Set
    End Property

    Protected Overrides Sub OnSubscribeControlEvents(ByVal control As Control)
        MyBase.OnSubscribeControlEvents(control)
    End Sub

    ''' <summary>
    ''' After the host unsubscribes, picker changes no longer reach this item's ValueChanged;
    ''' OnSubscribeControlEvents adds nothing back, so a later subscribe does not rehook it.
    ''' </summary>
    Protected Overrides Sub OnUnsubscribeControlEvents(ByVal control As Control)
        MyBase.OnUnsubscribeControlEvents(control)
        RemoveHandler DtPick.ValueChanged, AddressOf DtPick_ValueChanged
    End Sub

    ' Declare the ValueChanged event.
    Public Event ValueChanged(ByVal sender As Object, ByVal e As EventArgs)

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The picker is disposed first, and the Finally still runs the base dispose if that call
        ' throws.
        Try
            DtPick.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private Sub DtPick_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Re-raises the picker's change with this item as sender, so handlers see the tool strip
        ' item and not the inner control.
        RaiseEvent ValueChanged(Me, e)
    End Sub

End Class

''' <summary>
''' Panel that takes only its background colour from the style and passes its children on.
''' </summary>
Public Class TPanel
    Inherits Panel
    Implements ILayOut

    Protected bAutoEstilo As Boolean = True
    Public Sub New()
    End Sub

    <Category("Design"), Browsable(True), Description("Indica se o Estilo será utilizado de forma automática")> _
        Public Property AutoEstilo() As Boolean
        Get
            Return bAutoEstilo
        End Get
        Set(ByVal value As Boolean)
            bAutoEstilo = value
        End Set
    End Property

    Public Sub AjustaLayOut() Implements ILayOut.AjustaLayOut
        If bAutoEstilo Then
            BackColor = Estilo.cPanelFundo
        End If
        Estilo.AjustaLayout(Controls)
    End Sub

End Class
