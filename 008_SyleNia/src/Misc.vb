' Supplies WinForms controls that share one styling step: each text, combo and list control
' implements ILayOut.AjustaLayOut, which builds a font from Estilo's family, size and bold/italic
' flags, applies Estilo's colors, then hands its child controls to Estilo.AjustaLayout. The CNPJ
' and CPF masked boxes set their mask only inside AjustaLayOut, so it must run before they format
' input. On every TextChanged they run their check-digit validator, set Invalido and turn the text
' red on failure. The combo box opens its list shortly after gaining focus and, when validating,
' accepts only text matching an item.
Imports System.ComponentModel

Public Class ListItemAtivo
	Inherits ListItem

	''' <summary>
	''' Nullable, but both constructors assign it, so it starts as True or False.
	''' </summary>
	Public Ativo As Boolean?

	Public Sub New(sTexto As String, sValor As String, ativo As Boolean)
		MyBase.Value = sValor
		MyBase.Text = sTexto
		Me.Ativo = ativo
	End Sub

	''' <summary>
	''' Takes Text and Value from an existing item and adds the flag.
	''' </summary>
	Public Sub New(obj As ListItem, ativo As Boolean)
		MyBase.Value = obj.Value
		MyBase.Text = obj.Text
		Me.Ativo = ativo
	End Sub

End Class

Public Class TCNPJTextBox
	Inherits MaskedTextBox
	Implements ILayOut

	''' <summary>
	''' Cleared at the start of each TextChanged and set again only when the check-digit test fails.
	''' </summary>
	Protected _Invalido As Boolean = False

	Public Sub New()
		MyBase.New
	End Sub

	<Category("Behavior"), Browsable(True)>
	<Description("Indica se o cnpj é válido")>
	Public Property Invalido() As Boolean
		Get
			Return _Invalido
		End Get
		Set(ByVal value As Boolean)
			_Invalido = value
		End Set
	End Property

	' Ajuste de Layout
	Public Sub AjustaLayOut() Implements ILayOut.AjustaLayOut

		InitializeComponent()
		' InitializeComponent runs first, so the mask and en-US culture are applied here and again
		' on each later call; until then the box has no mask.
		Dim oFontStyle As FontStyle

		oFontStyle = FontStyle.Regular
		If Estilo.bTextBold Then
			' FontStyle values are separate bits, so adding Bold and Italic to Regular combines
			' them as Or would.
			oFontStyle += FontStyle.Bold
		End If
		If Estilo.bTextItalic Then
			oFontStyle += FontStyle.Italic
		End If
		Me.Font = New Font(Estilo.sFont, Estilo.FontSize, oFontStyle)

		If Me.ReadOnly Then
			Me.BackColor = Estilo.cTextFundoRO
		Else
			Me.BackColor = Estilo.cTextFundo
		End If
		Me.ForeColor = Estilo.cTextTexto

		' Child controls get the same styling pass through Estilo.
		Estilo.AjustaLayout(Me.Controls)

	End Sub

	''' <summary>
	''' Keeps the background in step when ReadOnly is toggled after layout.
	''' </summary>
	Private Sub TCNPJTextBox_ReadOnlyChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ReadOnlyChanged
		If Me.ReadOnly Then
			Me.BackColor = Estilo.cTextFundoRO
		Else
			Me.BackColor = Estilo.cTextFundo
		End If

	End Sub

	Private Sub txtCNPJ_TextChanged(sender As Object, e As System.EventArgs) Handles Me.TextChanged
		Try

			_Invalido = False

			Dim sCnpj As String

			sCnpj = Me.Text

			sCnpj = sCnpj.Replace(" ", "0")
			If Len(sCnpj) < 14 Then
				sCnpj = $"{sCnpj.PadLeft(14 - Len(sCnpj), "0"c)}{sCnpj}"
			End If

			Me.ForeColor = Estilo.cTextTexto

			' An empty box is not flagged, but any partial entry is, because ValidaCNPJ needs 14
			' digits.
			' Under Mono, TextChanged runs while Text still shows the mask's literals and prompts.
			Dim sDigitos As String = Me.Text.Replace(".", "").Replace("/", "").Replace("-", "").Replace("_", "")
			' Example: a partial entry "12.345" strips to "12345", which is not empty and fails
			' the 14-character check, so the box turns red.
			If Not String.IsNullOrEmpty(sDigitos) AndAlso Not ValidaCNPJ(sDigitos) Then
				_Invalido = True
				Me.ForeColor = Color.Red
			End If
		Catch ex As Exception
			MsgBox(ex.ToString)
		End Try
	End Sub

	''' <summary>
	''' Computes both check digits from the first 12 digits and compares them with positions 12 and
	''' 13; input shorter than 14 fails, and characters past position 13 are not read.
	''' </summary>
	Public Shared Function ValidaCNPJ(ByVal CNPJ As String) As Boolean

		If CNPJ Is Nothing Then
			Return False
		End If

		If CNPJ.Length < 14 Then
			Return False
		End If

		' Each character becomes its digit value, so the sums below work on numbers, not
		' characters.
		Dim v_CNPJ() As Integer = Array.ConvertAll(CNPJ.ToCharArray(), New Converter(Of Char, Integer)(AddressOf Val))
		Dim Soma As Integer = 0

		' Weights run 5,4,3,2, then wrap to 9: 5,4,3,2,9,8,7,6,5,4,3,2 over digits 0 to 11.
		Dim Mult As Integer = 5
		For Cont As Integer = 0 To 11
			Soma += v_CNPJ(Cont) * Mult
			Mult -= 1
			If Mult = 1 Then Mult = 9
		Next

		' Takes the sum mod 11; a remainder of 0 or 1 gives digit 0, otherwise 11 minus it.
		' Example: sum 200 leaves 2, so the digit must be 9.
		Soma = Soma - (11 * (Soma \ 11))
		If Soma <= 1 Then
			Soma = 0
		Else
			Soma = 11 - Soma
		End If

		If Soma = v_CNPJ(12) Then

			Soma = 0
			' Second pass weights 6,5,4,3,2,9,...,2 over 13 digits, so the first check digit
			' counts too.
			Mult = 6
			For Cont As Integer = 0 To 12
				Soma += v_CNPJ(Cont) * Mult
				Mult -= 1
				If Mult = 1 Then Mult = 9
			Next

			Soma = Soma - (11 * (Soma \ 11))
			If Soma <= 1 Then
				Soma = 0
			Else
				Soma = 11 - Soma
			End If

			Return Soma = v_CNPJ(13)

		Else

			Return False

		End If

	End Function

	Private Sub InitializeComponent()
		Me.SuspendLayout()
		' 
		' txtCNPJ
		' 
		Me.Mask = "99.999.999/9999-99"
		Me.Culture = New System.Globalization.CultureInfo("en-US")
		Me.CutCopyMaskFormat = MaskFormat.ExcludePromptAndLiterals
		Me.TextMaskFormat = MaskFormat.ExcludePromptAndLiterals
		Me.ResumeLayout(False)

	End Sub
End Class

Public Class TComboBoxObj
	Inherits ComboBox
	Implements ILayOut

	Protected bAutoEstilo As Boolean = True

	''' <summary>
	''' WithEvents binds the Tick handler to whichever timer the field holds at the time.
	''' </summary>
	Protected WithEvents oTimerDropDown As Timer

	Public Sub New()
		MyBase.New
	End Sub

	<Category("Design"), Browsable(True)>
	<Description("Indica se o Estilo será utilizado de forma automática")>
	Public Property AutoEstilo() As Boolean
		Get
			Return bAutoEstilo
		End Get
		Set(ByVal value As Boolean)
			bAutoEstilo = value
		End Set
	End Property

	' Ajuste de Layout
	Public Sub AjustaLayOut() Implements ILayOut.AjustaLayOut
		Dim oFontStyle As FontStyle

		If bAutoEstilo = True Then
			oFontStyle = FontStyle.Regular
			If Estilo.bComboBold Then
				oFontStyle += FontStyle.Bold
			End If
			If Estilo.bComboItalic Then
				oFontStyle += FontStyle.Italic
			End If
			Me.Font = New Font(Estilo.sFont, Estilo.FontSize, oFontStyle)

			Me.BackColor = Estilo.cComboFundo
			Me.ForeColor = Estilo.cComboTexto
		End If
		Estilo.AjustaLayout(Me.Controls)

	End Sub

	Private Sub TComboBoxObj_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
		Try
			If Not Me.DroppedDown Then

				' Stops a still-pending earlier timer so it cannot also fire.
				If oTimerDropDown IsNot Nothing Then
					Me.oTimerDropDown.Stop()
				End If

				Me.oTimerDropDown = New Timer
				With Me.oTimerDropDown
					' set the time to 5ms
					.Interval = 5
					' enable timer
					.Enabled = True
					' The 5 ms timer defers opening the list to a later Tick instead of doing it
					' inside GotFocus.
					.Start()
				End With
			End If
		Catch ex As Exception
		End Try
	End Sub

	Private Sub oTimerDropDown_Tick(ByVal sender As Object, ByVal e As System.EventArgs) _
	  Handles oTimerDropDown.Tick
		Try
			Me.oTimerDropDown.Stop()
			' Cleared so the next GotFocus creates a fresh timer.
			Me.oTimerDropDown = Nothing
			If Not Me.DroppedDown Then
				Me.DroppedDown = True
			End If
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Linear scan comparing each item's ToString to valor; returns the first match, or Nothing if
	''' no item matches.
	''' </summary>
	Public Function ComboFindByText(valor As String)

		Dim i As Integer

		For i = 0 To (Items.Count - 1)
			If Me.Items(i).ToString = valor Then
				Return Items(i)
			End If
		Next

		Return Nothing

	End Function

	Private Sub TComboBoxObj_Validating(sender As Object, e As CancelEventArgs) Handles Me.Validating

		Dim oItem

		' An empty box is allowed and just clears the selection.
		If Me.Text = String.Empty Then
			SelectedIndex = -1
			Return
		End If

		oItem = ComboFindByText(Me.Text)
		' Unmatched text beeps, cancels validation so focus stays, and clears the text for
		' retyping.
		If oItem Is Nothing Then
			Beep()
			e.Cancel = True
			Me.Text = String.Empty
			Return
		End If

		' A match selects that item, so SelectedItem and SelectedIndex follow the typed text.
		Me.SelectedItem = oItem

	End Sub

End Class

Public Class TListBoxObj
	Inherits ListBox
	Implements ILayOut

	''' <summary>
	''' When False, AjustaLayOut leaves font and colors alone, but child controls are still styled.
	''' </summary>
	Protected bAutoEstilo As Boolean = True

	' Ajuste de Layout
	Public Sub AjustaLayOut() Implements ILayOut.AjustaLayOut
		Dim oFontStyle As FontStyle

		If bAutoEstilo = True Then
			oFontStyle = FontStyle.Regular
			If Estilo.bComboBold Then
				oFontStyle += FontStyle.Bold
			End If
			If Estilo.bComboItalic Then
				oFontStyle += FontStyle.Italic
			End If
			Me.Font = New Font(Estilo.sFont, Estilo.FontSize, oFontStyle)

			Me.BackColor = Estilo.cComboFundo
			Me.ForeColor = Estilo.cComboTexto
		End If
		Estilo.AjustaLayout(Me.Controls)

	End Sub

	<Category("Design"), Browsable(True)>
	<Description("Indica se o Estilo será utilizado de forma automática")>
	Public Property AutoEstilo() As Boolean
		Get
			Return bAutoEstilo
		End Get
		Set(ByVal value As Boolean)
			bAutoEstilo = value
		End Set
	End Property

End Class

Public Class TCPFTextBox
	Inherits MaskedTextBox
	Implements ILayOut

	Protected _Invalido As Boolean = False

	Public Sub New()
		MyBase.New
	End Sub

	<Category("Behavior"), Browsable(True)>
	<Description("Indica se o cpf é válido")>
	Public Property Invalido() As Boolean
		Get
			Return _Invalido
		End Get
		Set(ByVal value As Boolean)
			_Invalido = value
		End Set
	End Property

	' Ajuste de Layout
	Public Sub AjustaLayOut() Implements ILayOut.AjustaLayOut

		InitializeComponent()
		Dim oFontStyle As FontStyle

		oFontStyle = FontStyle.Regular
		If Estilo.bTextBold Then
			oFontStyle += FontStyle.Bold
		End If
		If Estilo.bTextItalic Then
			oFontStyle += FontStyle.Italic
		End If
		Me.Font = New Font(Estilo.sFont, Estilo.FontSize, oFontStyle)

		If Me.ReadOnly Then
			Me.BackColor = Estilo.cTextFundoRO
		Else
			Me.BackColor = Estilo.cTextFundo
		End If
		Me.ForeColor = Estilo.cTextTexto

		Estilo.AjustaLayout(Me.Controls)

	End Sub

	Private Sub TCPFTextBox_ReadOnlyChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ReadOnlyChanged
		If Me.ReadOnly Then
			Me.BackColor = Estilo.cTextFundoRO
		Else
			Me.BackColor = Estilo.cTextFundo
		End If

	End Sub

	Private Sub txtCPF_TextChanged(sender As Object, e As System.EventArgs) Handles Me.TextChanged
		Try
			_Invalido = False

			' An empty box is marked invalid too, since ValidaCPF accepts only exactly 11 digits.
			' Under Mono, TextChanged runs while Text still shows the mask's literals and prompts.
			If ValidaCPF(Me.Text.Replace(".", "").Replace("-", "").Replace("_", "")) Then
				Me.ForeColor = Estilo.cTextTexto
			Else
				_Invalido = True
				Me.ForeColor = Color.Red
			End If
		Catch ex As Exception
			MsgBox(ex.ToString)
		End Try
	End Sub

	''' <summary>
	''' Requires exactly 11 digit characters, rejects repeated-digit strings, then checks both check
	''' digits.
	''' </summary>
	Public Shared Function ValidaCPF(ByVal CPF As String) As Boolean
		Dim intSoma, intContador, intCont As Integer
		Dim charArray() As Char

		If CPF Is Nothing Then
			Return False
		End If

		If CPF.Length <> 11 Then
			Return False
		End If

		For intContador = 0 To 10
			If CPF.Chars(intContador) < "0" Or CPF.Chars(intContador) > "9" Then
				Return False
			End If
		Next

		For intContador = 0 To 9
			' Strings like "11111111111" would pass the checksum, so all ten repeated-digit forms
			' are rejected first.
			If CPF.Equals(String.Concat(Enumerable.Repeat(intContador.ToString, 11))) Then
				Return False
			End If
		Next

		charArray = CPF.ToCharArray

		For intCont = 0 To 1

			intSoma = 0

			' Pass 0 weights digits 0 to 8 by 10 down to 2; pass 1 weights digits 0 to 9 by 11
			' down to 2.
			For intContador = 0 To 8 + intCont
				intSoma += (Integer.Parse(charArray(intContador)) * (10 + intCont - intContador))
			Next

			' Becomes 11 minus (sum mod 11). A remainder of 0 gives 11 and 1 gives 10, both mapped
			' to 0; a remainder of 4 gives 7.
			intSoma = 11 - (intSoma - (intSoma \ 11) * 11)

			If (intSoma = 10) Or (intSoma = 11) Then
				intSoma = 0
			End If

			If intSoma <> Integer.Parse(charArray(9 + intCont)) Then
				Return False
			End If
		Next

		Return True

	End Function

	Private Sub InitializeComponent()
		Me.SuspendLayout()
		' 
		' txtCPF
		' 
		Me.Mask = "999.999.999-99"
		Me.Culture = New System.Globalization.CultureInfo("en-US")
		Me.CutCopyMaskFormat = MaskFormat.ExcludePromptAndLiterals
		Me.TextMaskFormat = MaskFormat.ExcludePromptAndLiterals
		Me.ResumeLayout(False)

	End Sub

End Class

Public Class TPictureWait
	Inherits PictureBox

	Public Sub New()
		MyBase.New()
		MyBase.Image = My.Resources.Spin_1s_200px
		' Zoom scales the spinner image to the box while keeping its aspect ratio.
		MyBase.SizeMode = PictureBoxSizeMode.Zoom
	End Sub

End Class
