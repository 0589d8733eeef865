' Rich text box styled from Estilo that checks and normalises its text by TipoDado and Formato.
' AjustaLayOut sets font and colors when AutoEstilo is on, and the ReadOnlyChanged handler updates
' the background when ReadOnly is toggled later. On Validating, non-empty text is parsed for the
' chosen type and format and rewritten in a canonical form; a parse failure cancels the event and
' shows a message box. PegaValor parses the current text the same way without changing it and
' returns the typed value, or Nothing when the text is empty, does not parse, or the type and
' format pair has no case.
Imports System.Windows.Forms
Imports System.Drawing
Imports TeldeRex
Public Class TRichTextBox
    Inherits System.Windows.Forms.RichTextBox
    Implements SyleNia.ILayOut

    ''' <summary>
    ''' Backing field for TipoDado, public so code can set it directly. The default DTString makes
    ''' Validating leave the text alone and PegaValor return it unchanged.
    ''' </summary>
    Public nTipoDado As eDataType = eDataType.DTString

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
    ''' <summary>
    ''' Starts True, so AjustaLayOut and the ReadOnlyChanged handler apply Estilo colors unless the
    ''' designer turns it off.
    ''' </summary>
    Protected bAutoEstilo As Boolean = True

    ''' <summary>
    ''' Setting TipoDado does not re-check the current text; the new type is first used at the next
    ''' Validating or PegaValor call.
    ''' </summary>
    <System.ComponentModel.Category("Design"), _
    System.ComponentModel.Browsable(True), _
        System.ComponentModel.Description("Indica o tipo de dado do campo")> _
    Public Property TipoDado() As eDataType
        Get
            Return nTipoDado
        End Get
        Set(ByVal Value As eDataType)
            nTipoDado = Value
        End Set
    End Property

    ''' <summary>
    ''' Backing field for Formato, defaulting to Texto. No branch in Validating or PegaValor handles
    ''' Texto, so a numeric or date TipoDado left at this default is never checked, and PegaValor
    ''' returns Nothing for it.
    ''' </summary>
    Public nFormato As eFormat = eFormat.Texto
    <System.ComponentModel.Category("Design"), _
    System.ComponentModel.Browsable(True), _
        System.ComponentModel.Description("Indica o formato do campo")> _
    Public Property Formato() As eFormat
        Get
            Return nFormato
        End Get
        Set(ByVal Value As eFormat)
            nFormato = Value
        End Set
    End Property

    Public Sub AjustaLayOut() Implements ILayOut.AjustaLayOut
        If bAutoEstilo Then
            ' FontStyle flags are distinct bits and Regular is zero, so adding Bold and Italic
            ' gives the same result as combining them with Or; with both set the font is bold
            ' italic.
            Dim nFont As FontStyle = FontStyle.Regular
            If Estilo.bTextBold Then nFont += FontStyle.Bold
            If Estilo.bTextItalic Then nFont += FontStyle.Italic
            Me.Font = New Font(Estilo.sFont, Estilo.FontSize, nFont)
            ' A read-only box gets cFormFundo here, while the ReadOnlyChanged handler uses
            ' cTextFundoRO, so the read-only color shown depends on which of the two ran last.
            If Me.ReadOnly Then
                Me.BackColor = Estilo.cFormFundo
            Else
                Me.BackColor = Estilo.cTextFundo
            End If
            Me.ForeColor = Estilo.cTextTexto
        End If
        ' Runs whatever AutoEstilo is, so any child controls are still passed to Estilo.
        Estilo.AjustaLayout(Me.Controls)
    End Sub

    ''' <summary>
    ''' Only the background follows ReadOnly; font and text color stay as AjustaLayOut left them.
    ''' </summary>
    Private Sub TRichTextBox_ReadOnlyChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ReadOnlyChanged
        If bAutoEstilo Then
            If Me.ReadOnly Then
                Me.BackColor = Estilo.cTextFundoRO
            Else
                Me.BackColor = Estilo.cTextFundo
            End If
        End If
    End Sub

    ''' <summary>
    ''' Normalises the text when it parses and sets e.Cancel otherwise, which keeps focus in the box
    ''' until the text is fixed or cleared.
    ''' </summary>
    Private Sub TRichTextBox_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Validating
        ' Empty text always passes without parsing, whatever TipoDado is, so this handler never
        ' rejects an empty field.
        If Me.Text = String.Empty Then
            Exit Sub
        End If
        ' DTString, and any type and format pair not listed below, leave the text untouched and
        ' let validation pass.
        Select Case nTipoDado
            Case eDataType.DTDouble
                Dim ValorDouble As Double
                ' All Parse and ToString calls here use the current culture, so separators and the
                ' currency symbol follow the user's regional settings.
                Select Case nFormato
                    Case eFormat.Dinheiro
                        Try
                            ' The currency style takes the symbol and the negative form, so
                            ' "-R$ 12,50" parses again. Example in pt-BR: "R$ 1.234,567"
                            ' parses as 1234.567 and is shown as "R$ 1.234,57".
                            ValorDouble = Double.Parse(Me.Text, Globalization.NumberStyles.Currency)
                            ' Rounding before formatting keeps the text in line with the
                            ' two-decimal value PegaValor returns for the same input.
                            ValorDouble = Math.Round(ValorDouble, 2)
                            Me.Text = ValorDouble.ToString("c") 'c exibe já com o R$ do Culture
                        Catch ex As Exception
                            ' When Parse throws, the assignment to Text is skipped, so the
                            ' rejected input stays in the box for correction.
                            e.Cancel = True
                            MsgBox(ML.Valor("TTextBox001"), MsgBoxStyle.OkOnly)
                        End Try
                    Case eFormat.Inteiro
                        Try
                            ' Default Double parsing accepts a sign, a decimal part and group
                            ' separators but no currency symbol, so in pt-BR "1.234,6" passes and
                            ' "R$ 5" fails.
                            ValorDouble = Double.Parse(Me.Text)
                            ' Math.Round rounds halves to the even neighbour by default: "2,5"
                            ' becomes 2 and "3,5" becomes 4, shown without decimals.
                            ValorDouble = Math.Round(ValorDouble, 0)
                            Me.Text = ValorDouble.ToString
                        Catch ex As Exception
                            e.Cancel = True
                            MsgBox(ML.Valor("TTextBox001"), MsgBoxStyle.OkOnly)
                        End Try
                    Case eFormat.Numero
                        Try
                            ' The value is only re-printed in general format, so in pt-BR
                            ' "1.500,50" comes back as "1500,5".
                            ValorDouble = Double.Parse(Me.Text)
                            Me.Text = ValorDouble.ToString()
                        Catch ex As Exception
                            e.Cancel = True
                            MsgBox(ML.Valor("TTextBox001"), MsgBoxStyle.OkOnly)
                        End Try
                End Select
            Case eDataType.DTInteger
                Dim ValorInteger As Integer
                Select Case nFormato
                    Case eFormat.Dinheiro
                        Try
                            ' The currency style accepts thousands separators and a zero decimal
                            ' part, so "R$ 1.000" gives 1000; "R$ 1,5" is rejected.
                            ValorInteger = Integer.Parse(Me.Text, Globalization.NumberStyles.Currency)
                            ' No rounding step is needed for a whole number; with "c" the value
                            ' 1000 is shown with two zero decimals, as "R$ 1.000,00" in pt-BR.
                            Me.Text = ValorInteger.ToString("c") 'c exibe já com o R$ do Culture
                        Catch ex As Exception
                            e.Cancel = True
                            MsgBox(ML.Valor("TTextBox001"), MsgBoxStyle.OkOnly)
                        End Try
                    Case eFormat.Inteiro
                        Try
                            ' Integer parsing without a style allows only spaces and a sign, so
                            ' "1.000" and "1,0" fail; values past Integer's range throw
                            ' OverflowException, caught like any other bad input.
                            ValorInteger = Integer.Parse(Me.Text)
                            Me.Text = ValorInteger.ToString()
                        Catch ex As Exception
                            e.Cancel = True
                            MsgBox(ML.Valor("TTextBox001"), MsgBoxStyle.OkOnly)
                        End Try
                    ' Numero and Inteiro parse identically for whole-number types.
                    Case eFormat.Numero
                        Try
                            ValorInteger = Integer.Parse(Me.Text)
                            Me.Text = ValorInteger.ToString()
                        Catch ex As Exception
                            e.Cancel = True
                            MsgBox(ML.Valor("TTextBox001"), MsgBoxStyle.OkOnly)
                        End Try
                End Select
            Case eDataType.DTLong
                Dim ValorLong As Long
                ' Same rules as the Integer branch with Long's range, so "3000000000" is accepted
                ' here though the Integer branch rejects it.
                Select Case nFormato
                    Case eFormat.Dinheiro
                        Try
                            ValorLong = Long.Parse(Me.Text, Globalization.NumberStyles.Currency)
                            Me.Text = ValorLong.ToString("c") 'c exibe já com o R$ do Culture
                        Catch ex As Exception
                            e.Cancel = True
                            MsgBox(ML.Valor("TTextBox001"), MsgBoxStyle.OkOnly)
                        End Try
                    Case eFormat.Inteiro
                        Try
                            ValorLong = Long.Parse(Me.Text)
                            Me.Text = ValorLong.ToString()
                        Catch ex As Exception
                            e.Cancel = True
                            MsgBox(ML.Valor("TTextBox001"), MsgBoxStyle.OkOnly)
                        End Try
                    Case eFormat.Numero
                        Try
                            ValorLong = Long.Parse(Me.Text)
                            Me.Text = ValorLong.ToString()
                        Catch ex As Exception
                            e.Cancel = True
                            MsgBox(ML.Valor("TTextBox001"), MsgBoxStyle.OkOnly)
                        End Try
                End Select
            Case eDataType.DTSingle
                Dim ValorFloat As Single
                Select Case nFormato
                    Case eFormat.Dinheiro
                        Try
                            ' Unlike the Double branch, nothing rounds the value; "c" rounds only
                            ' the displayed text, so PegaValor can return more decimals than the
                            ' box shows.
                            ValorFloat = Single.Parse(Me.Text, Globalization.NumberStyles.Currency)
                            Me.Text = ValorFloat.ToString("c") 'c exibe já com o R$ do Culture
                        Catch ex As Exception
                            e.Cancel = True
                            MsgBox(ML.Valor("TTextBox001"), MsgBoxStyle.OkOnly)
                        End Try
                    Case eFormat.Inteiro
                        Try
                            ValorFloat = Single.Parse(Me.Text)
                            ' Math.Round takes the Single as a Double, and the result is narrowed
                            ' back to Single on assignment.
                            ValorFloat = Math.Round(ValorFloat, 0)
                            Me.Text = ValorFloat.ToString()
                        Catch ex As Exception
                            e.Cancel = True
                            MsgBox(ML.Valor("TTextBox001"), MsgBoxStyle.OkOnly)
                        End Try
                    Case eFormat.Numero
                        Try
                            ValorFloat = Single.Parse(Me.Text)
                            Me.Text = ValorFloat.ToString()
                        Catch ex As Exception
                            e.Cancel = True
                            MsgBox(ML.Valor("TTextBox001"), MsgBoxStyle.OkOnly)
                        End Try
                End Select
            Case eDataType.DTDate
                Dim FechaTrab As Date
                ' Date.Parse follows the current culture's date and time patterns; any format
                ' other than Data, Hora or DataHora leaves the text unchanged.
                Select Case nFormato
                    Case eFormat.Data
                        Try
                            FechaTrab = Date.Parse(Me.Text)
                            ' Rebuilding from year, month and day drops any time typed with the
                            ' date, leaving midnight of that day.
                            FechaTrab = New Date(FechaTrab.Year, FechaTrab.Month, FechaTrab.Day)
                            Me.Text = FechaTrab.ToShortDateString()
                        Catch ex As Exception
                            e.Cancel = True
                            MsgBox(ML.Valor("TTextBox002"), MsgBoxStyle.OkOnly)
                        End Try
                    Case eFormat.Hora
                        Try
                            FechaTrab = Date.Parse(Me.Text)
                            ' Date(0) is midnight of the first day of year one; adding only the
                            ' parsed hour and minute discards the typed date and seconds, so
                            ' "14:35:50" is shown as 14:35, and a date typed alone becomes 00:00.
                            Dim FechaLimpa As New Date(0)
                            FechaLimpa = FechaLimpa.AddHours(FechaTrab.Hour)
                            FechaTrab = FechaLimpa.AddMinutes(FechaTrab.Minute)
                            Me.Text = FechaTrab.ToShortTimeString()
                        Catch ex As Exception
                            e.Cancel = True
                            MsgBox(ML.Valor("TTextBox002"), MsgBoxStyle.OkOnly)
                        End Try
                    Case eFormat.DataHora
                        Try
                            FechaTrab = Date.Parse(Me.Text)
                            ' The text shows short date and short time, so typed seconds disappear
                            ' from it; a time typed without a date gets the current date from
                            ' Date.Parse.
                            Me.Text = String.Format("{0} {1}", FechaTrab.ToShortDateString, FechaTrab.ToShortTimeString)
                        Catch ex As Exception
                            e.Cancel = True
                            MsgBox(ML.Valor("TTextBox002"), MsgBoxStyle.OkOnly)
                        End Try
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Parses the text for TipoDado and Formato without changing Text. NomeCampo only fills the
    ''' error message; with ExibirErro False a bad value returns Nothing quietly, so Nothing stands
    ''' both for empty and for unparsable text.
    ''' </summary>
    Public Function PegaValor(ByVal NomeCampo As String, Optional ByVal ExibirErro As Boolean = True) As Object
        'Esta função pega o valor "bem formado" para o campo. 
        If Me.nTipoDado = eDataType.DTString Then
            ' The text is returned even when empty, so DTString never yields Nothing.
            Return Me.Text()
        End If
        'Não é string, testa se está formatado com dinheiro...
        If Me.Text() <> String.Empty Then
            ' Empty text for any other type yields Nothing rather than zero or a default date.
            Select Case Me.nTipoDado
                Case eDataType.DTDouble
                    Select Case Me.nFormato
                        Case eFormat.Dinheiro
                            Try
                                Return Math.Round(Double.Parse(Me.Text, Globalization.NumberStyles.Currency), 2)
                            Catch ex As Exception
                                ' After the message the code leaves the Select and reaches the
                                ' final Return Nothing.
                                If ExibirErro Then MsgBox(String.Format(ML.Valor("TTextBox003"), NomeCampo), MsgBoxStyle.OkOnly)
                            End Try
                        Case eFormat.Inteiro
                            Try
                                ' Returns a whole-valued Double, not an Integer; with half-to-even
                                ' rounding "7,5" gives 8 and "6,5" gives 6.
                                Return Math.Round(Double.Parse(Me.Text), 0)
                            Catch ex As Exception
                                If ExibirErro Then MsgBox(String.Format(ML.Valor("TTextBox003"), NomeCampo), MsgBoxStyle.OkOnly)
                            End Try
                        Case eFormat.Numero
                            Try
                                Return Double.Parse(Me.Text)
                            Catch ex As Exception
                                If ExibirErro Then MsgBox(String.Format(ML.Valor("TTextBox003"), NomeCampo), MsgBoxStyle.OkOnly)
                            End Try
                    End Select
                Case eDataType.DTInteger
                    Select Case Me.nFormato
                        Case eFormat.Dinheiro
                            Try
                                Return Integer.Parse(Me.Text, Globalization.NumberStyles.Currency)
                            Catch ex As Exception
                                If ExibirErro Then MsgBox(String.Format(ML.Valor("TTextBox003"), NomeCampo), MsgBoxStyle.OkOnly)
                            End Try
                        Case eFormat.Inteiro
                            Try
                                Return Integer.Parse(Me.Text)
                            Catch ex As Exception
                                If ExibirErro Then MsgBox(String.Format(ML.Valor("TTextBox003"), NomeCampo), MsgBoxStyle.OkOnly)
                            End Try
                        Case eFormat.Numero
                            Try
                                Return Integer.Parse(Me.Text)
                            Catch ex As Exception
                                If ExibirErro Then MsgBox(String.Format(ML.Valor("TTextBox003"), NomeCampo), MsgBoxStyle.OkOnly)
                            End Try
                    End Select
                Case eDataType.DTLong
                    Select Case Me.nFormato
                        Case eFormat.Dinheiro
                            Try
                                Return Long.Parse(Me.Text, Globalization.NumberStyles.Currency)
                            Catch ex As Exception
                                If ExibirErro Then MsgBox(String.Format(ML.Valor("TTextBox003"), NomeCampo), MsgBoxStyle.OkOnly)
                            End Try
                        Case eFormat.Inteiro
                            Try
                                Return Long.Parse(Me.Text)
                            Catch ex As Exception
                                If ExibirErro Then MsgBox(String.Format(ML.Valor("TTextBox003"), NomeCampo), MsgBoxStyle.OkOnly)
                            End Try
                        Case eFormat.Numero
                            Try
                                Return Long.Parse(Me.Text)
                            Catch ex As Exception
                                If ExibirErro Then MsgBox(String.Format(ML.Valor("TTextBox003"), NomeCampo), MsgBoxStyle.OkOnly)
                            End Try
                    End Select
                Case eDataType.DTSingle
                    Select Case Me.nFormato
                        Case eFormat.Dinheiro
                            Try
                                Return Single.Parse(Me.Text, Globalization.NumberStyles.Currency)
                            Catch ex As Exception
                                If ExibirErro Then MsgBox(String.Format(ML.Valor("TTextBox003"), NomeCampo), MsgBoxStyle.OkOnly)
                            End Try
                        Case eFormat.Inteiro
                            Try
                                ' Math.Round yields a Double here, so CSng makes the boxed result
                                ' a Single like the other Single cases.
                                Return CSng(Math.Round(Single.Parse(Me.Text), 0))
                            Catch ex As Exception
                                If ExibirErro Then MsgBox(String.Format(ML.Valor("TTextBox003"), NomeCampo), MsgBoxStyle.OkOnly)
                            End Try
                        Case eFormat.Numero
                            Try
                                Return Single.Parse(Me.Text)
                            Catch ex As Exception
                                If ExibirErro Then MsgBox(String.Format(ML.Valor("TTextBox003"), NomeCampo), MsgBoxStyle.OkOnly)
                            End Try
                    End Select
                Case eDataType.DTDate
                    Dim FechaTrab As Date
                    Select Case Me.nFormato
                        Case eFormat.Data
                            Try
                                FechaTrab = Date.Parse(Me.Text)
                                FechaTrab = New Date(FechaTrab.Year, FechaTrab.Month, FechaTrab.Day)
                                Return FechaTrab
                            Catch ex As Exception
                                If ExibirErro Then MsgBox(String.Format(ML.Valor("TTextBox004"), NomeCampo), MsgBoxStyle.OkOnly)
                            End Try
                        Case eFormat.Hora
                            Try
                                FechaTrab = Date.Parse(Me.Text)
                                Dim FechaLimpa As New Date(0)
                                FechaLimpa = FechaLimpa.AddHours(FechaTrab.Hour)
                                FechaTrab = FechaLimpa.AddMinutes(FechaTrab.Minute)
                                ' Only hour and minute carry the input; the date part is always
                                ' the first day of year one.
                                Return FechaTrab
                            Catch ex As Exception
                                If ExibirErro Then MsgBox(String.Format(ML.Valor("TTextBox004"), NomeCampo), MsgBoxStyle.OkOnly)
                            End Try
                        Case eFormat.DataHora
                            Try
                                FechaTrab = Date.Parse(Me.Text)
                                ' Returned with its seconds intact, although the text Validating
                                ' writes leaves them out.
                                Return FechaTrab
                            Catch ex As Exception
                                If ExibirErro Then MsgBox(String.Format(ML.Valor("TTextBox004"), NomeCampo), MsgBoxStyle.OkOnly)
                            End Try
                    End Select
            End Select
        End If
        ' Reached for empty text, after any Catch, and for type and format pairs with no case.
        Return Nothing
    End Function
End Class
