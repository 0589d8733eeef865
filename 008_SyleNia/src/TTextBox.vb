' Text box that styles itself from Estilo and treats its text as a typed value chosen by the pair
' TipoDado and Formato. On Validating it parses the text for that pair and rewrites it in a
' normalized form, or cancels and shows a localized message. PegaValor later parses the same Text
' again and returns a typed Object, so each normalized form must parse back under the same pair.
' DTString skips validation, and pairs with no matching case, such as DTDouble with Data, are left
' as typed and read as Nothing.
Option Explicit On
Imports System.ComponentModel
Imports TeldeRex

Public Class TTextBox
    Inherits System.Windows.Forms.TextBox
    Implements ILayOut

#Region "Variáveis"
    ''' <summary>
    ''' Both public fields are also exposed as TipoDado and Formato. The defaults DTString and Texto
    ''' make the box plain text: nothing is validated and PegaValor returns Text.
    ''' </summary>
    Public nTipoDado As eDataType = eDataType.DTString
    Public nFormato As eFormat = eFormat.Texto
    Protected bAutoEstilo As Boolean = True
#End Region

    Public Sub New()
        MyBase.New()
    End Sub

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

    <Category("Design"), Browsable(True), Description("Indica o tipo de dado do campo")> _
    Public Property TipoDado() As eDataType
        Get
            Return nTipoDado
        End Get
        Set(ByVal value As eDataType)
            nTipoDado = value
        End Set
    End Property

    <Category("Design"), Browsable(True), Description("Indica o formato do campo")> _
    Public Property Formato() As eFormat
        Get
            Return nFormato
        End Get
        Set(ByVal value As eFormat)
            nFormato = value
        End Set
    End Property

#End Region

    Public Sub AjustaLayOut() Implements ILayOut.AjustaLayOut
        If bAutoEstilo Then
            Dim nNewStyle As System.Drawing.FontStyle = FontStyle.Regular
            If Estilo.bTextBold Then
                nNewStyle += FontStyle.Bold
            End If
            If Estilo.bTextItalic Then
                nNewStyle += FontStyle.Italic
            End If
            Me.Font = New Drawing.Font(Estilo.sFont, Estilo.FontSize, nNewStyle)

            ' ReadOnly picks between two backgrounds. TTextBox_ReadOnlyChanged repeats the same
            ' choice, so the color follows later changes of ReadOnly.
            If Me.ReadOnly Then
                Me.BackColor = Estilo.cTextFundoRO
            Else
                Me.BackColor = Estilo.cTextFundo
            End If
            Me.ForeColor = Estilo.cTextTexto
        End If
        ' Runs even when AutoEstilo is false, so child controls are still handed to Estilo.
        Estilo.AjustaLayout(Me.Controls)
    End Sub

    ''' <summary>
    ''' Keeps the read-only background in step after the first AjustaLayOut. With AutoEstilo off, it
    ''' leaves BackColor alone.
    ''' </summary>
    Private Sub TTextBox_ReadOnlyChanged(sender As Object, e As EventArgs) Handles Me.ReadOnlyChanged
        If bAutoEstilo Then
            If Me.ReadOnly Then
                Me.BackColor = Estilo.cTextFundoRO
            Else
                Me.BackColor = Estilo.cTextFundo
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs when focus leaves the box, and empty text is always accepted. Each failed parse sets
    ''' e.Cancel, which holds focus in the box until the text is corrected or emptied, and shows the
    ''' message for key TTextBox001 (numbers) or TTextBox002 (dates). A success replaces Text with
    ''' the value formatted for the current culture.
    ''' </summary>
    Private Sub TTextBox_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Validating
        Dim nDouble As Double
        Dim nInt As Integer
        Dim nLong As Long

        If Me.Text <> String.Empty Then
            ' DTString, and any format not listed under a type, match no Case and leave the text
            ' as typed.
            Select Case nTipoDado
                Case eDataType.DTDouble

                    Select Case nFormato
                        Case eFormat.Dinheiro
                            Try
                                ' The currency style takes the culture's symbol, thousands
                                ' separators and its negative form ("-R$ 12,50", "($12.50)"), so
                                ' the text written below parses again. In en-US, "$1,234.567"
                                ' parses to 1234.567, rounds to 1234.57 and shows as "$1,234.57".
                                nDouble = Double.Parse(Me.Text, Globalization.NumberStyles.Currency)
                                nDouble = Math.Round(nDouble, 2)
                                Me.Text = nDouble.ToString("c")
                            Catch ex As Exception
                                e.Cancel = True
                                ' The text stays as typed, so the user can correct it while focus
                                ' is held.
                                MsgBox(ML.Valor("TTextBox001"))
                            End Try

                        Case eFormat.Inteiro
                            Try
                                nDouble = Double.Parse(Me.Text)
                                ' Math.Round with 0 digits rounds halves to even: "2.5" becomes 2
                                ' and "3.5" becomes 4. Double.Parse with its default style rejects
                                ' a currency symbol here.
                                nDouble = Math.Round(nDouble, 0)
                                Me.Text = nDouble.ToString
                            Catch ex As Exception
                                e.Cancel = True
                                MsgBox(ML.Valor("TTextBox001"))
                            End Try

                        Case eFormat.Numero
                            Try
                                ' Full precision is kept, and the text is rewritten in the default
                                ' Double form. In en-US, "1,234.50" becomes "1234.5" and "007"
                                ' becomes "7".
                                nDouble = Double.Parse(Me.Text)
                                Me.Text = nDouble.ToString
                            Catch ex As Exception
                                e.Cancel = True
                                MsgBox(ML.Valor("TTextBox001"))
                            End Try
                    End Select

                Case eDataType.DTInteger

                    Select Case nFormato
                        Case eFormat.Dinheiro
                            Try
                                ' The currency style allows a decimal point, but Integer.Parse
                                ' accepts only zeros after it. "$12.00" gives 12, while "$12.50"
                                ' throws and lands in the Catch; this is also why the "$12.00"
                                ' written back next parses again.
                                nInt = Integer.Parse(Me.Text, Globalization.NumberStyles.Currency)
                                Me.Text = nInt.ToString("c")
                            Catch ex As Exception
                                e.Cancel = True
                                MsgBox(ML.Valor("TTextBox001"))
                            End Try

                        Case eFormat.Inteiro
                            Try
                                ' The default Integer style allows no decimal point or thousands
                                ' separator, so "1,000" or "12.0" fails, as does any value beyond
                                ' Integer's range.
                                nInt = Integer.Parse(Me.Text)
                                ' Rewriting drops surrounding spaces and leading zeros: " 0042 "
                                ' becomes "42".
                                Me.Text = nInt.ToString
                            Catch ex As Exception
                                e.Cancel = True
                                MsgBox(ML.Valor("TTextBox001"))
                            End Try

                        Case eFormat.Numero
                            Try
                                ' For whole-number types, Numero behaves exactly like Inteiro.
                                nInt = Integer.Parse(Me.Text)
                                Me.Text = nInt.ToString
                            Catch ex As Exception
                                e.Cancel = True
                                MsgBox(ML.Valor("TTextBox001"))
                            End Try
                    End Select

                Case eDataType.DTLong

                    Select Case nFormato
                        Case eFormat.Dinheiro
                            Try
                                ' Same rules as the Integer branch, over the 64-bit Long range.
                                nLong = Long.Parse(Me.Text, Globalization.NumberStyles.Currency)
                                Me.Text = nLong.ToString("c")
                            Catch ex As Exception
                                e.Cancel = True
                                MsgBox(ML.Valor("TTextBox001"))
                            End Try

                        Case eFormat.Inteiro
                            Try
                                nLong = Long.Parse(Me.Text)
                                Me.Text = nLong.ToString
                            Catch ex As Exception
                                e.Cancel = True
                                MsgBox(ML.Valor("TTextBox001"))
                            End Try

                        Case eFormat.Numero
                            Try
                                nLong = Long.Parse(Me.Text)
                                Me.Text = nLong.ToString
                            Catch ex As Exception
                                e.Cancel = True
                                MsgBox(ML.Valor("TTextBox001"))
                            End Try
                    End Select

                Case eDataType.DTSingle
                    Dim nSingle As Single

                    Select Case nFormato
                        Case eFormat.Dinheiro
                            Try
                                ' Unlike the Double branch, the value is not rounded before
                                ' display. "$1.234" is shown as "$1.23" with the culture's
                                ' currency decimals, and since PegaValor reparses that text, it
                                ' then returns 1.23.
                                nSingle = Single.Parse(Me.Text, Globalization.NumberStyles.Currency)
                                Me.Text = nSingle.ToString("c")
                            Catch ex As Exception
                                e.Cancel = True
                                MsgBox(ML.Valor("TTextBox001"))
                            End Try

                        Case eFormat.Inteiro
                            Try
                                nSingle = Single.Parse(Me.Text)
                                ' Math.Round has no Single overload taking digits, so the value
                                ' widens to Double and CSng narrows the rounded result back.
                                nSingle = CSng(Math.Round(nSingle, 0))
                                Me.Text = nSingle.ToString
                            Catch ex As Exception
                                e.Cancel = True
                                MsgBox(ML.Valor("TTextBox001"))
                            End Try

                        Case eFormat.Numero
                            Try
                                nSingle = Single.Parse(Me.Text)
                                Me.Text = nSingle.ToString
                            Catch ex As Exception
                                e.Cancel = True
                                MsgBox(ML.Valor("TTextBox001"))
                            End Try

                    End Select

                Case eDataType.DTDate
                    Dim nDateTime As DateTime

                    Select Case nFormato
                        Case eFormat.Data
                            Try
                                nDateTime = DateTime.Parse(Me.Text)
                                ' Rebuilding from Year, Month and Day drops any typed time,
                                ' leaving the date at midnight.
                                nDateTime = New DateTime(nDateTime.Year, nDateTime.Month, nDateTime.Day)
                                Me.Text = nDateTime.ToShortDateString
                            Catch ex As Exception
                                e.Cancel = True
                                MsgBox(ML.Valor("TTextBox002"))
                            End Try

                        Case eFormat.Hora
                            Try
                                nDateTime = DateTime.Parse(Me.Text)
                                ' New DateTime(0) is midnight on the minimum date. Adding only
                                ' hours and minutes drops the typed date and seconds, so
                                ' "14:35:50" becomes 14:35 on that minimum date.
                                nDateTime = New DateTime(0).AddHours(nDateTime.Hour).AddMinutes(nDateTime.Minute)
                                Me.Text = nDateTime.ToShortTimeString
                            Catch ex As Exception
                                e.Cancel = True
                                MsgBox(ML.Valor("TTextBox002"))
                            End Try

                        Case eFormat.DataHora
                            Try
                                ' The text shows only the short date and short time, so any
                                ' seconds typed are dropped from Text and gone after the next
                                ' parse.
                                nDateTime = DateTime.Parse(Me.Text)
                                Me.Text = String.Format("{0} {1}", nDateTime.ToShortDateString, nDateTime.ToShortTimeString)
                            Catch ex As Exception
                                e.Cancel = True
                                MsgBox(ML.Valor("TTextBox002"))
                            End Try

                    End Select
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Returns the typed value of the current text, reparsing Text with the same type and format
    ''' rules as TTextBox_Validating. NomeCampo only fills the placeholder of the error message, and
    ''' ExibirErro False suppresses the message. A failed parse or an unhandled pair never assigns
    ''' the return value, so the caller gets Nothing, the same as for empty text.
    ''' </summary>
    Public Function PegaValor(NomeCampo As String, Optional ExibirErro As Boolean = True) As Object
        ' DTString returns Text unchanged, even when empty, before the empty check that yields
        ' Nothing for the other types.
        If nTipoDado = eDataType.DTString Then
            PegaValor = Me.Text
            Exit Function
        End If

        If Me.Text <> String.Empty Then
            Select Case nTipoDado
                Case eDataType.DTDouble

                    Select Case nFormato
                        Case eFormat.Dinheiro
                            Try
                                ' Rounds to 2 places like Validating, so the value is the same
                                ' whether or not Validating has already rewritten the text.
                                PegaValor = Math.Round(Double.Parse(Me.Text, Globalization.NumberStyles.Currency), 2)
                            Catch ex As Exception
                                If ExibirErro Then
                                    MsgBox(String.Format(ML.Valor("TTextBox003"), NomeCampo))
                                End If
                            End Try

                        Case eFormat.Inteiro
                            Try
                                ' Returns a Double with no fraction, not an Integer: "2.5" gives 2
                                ' by half-to-even rounding.
                                PegaValor = Math.Round(Double.Parse(Me.Text), 0)
                            Catch ex As Exception
                                If ExibirErro Then
                                    MsgBox(String.Format(ML.Valor("TTextBox003"), NomeCampo))
                                End If
                            End Try

                        Case eFormat.Numero
                            Try
                                PegaValor = Double.Parse(Me.Text)
                            Catch ex As Exception
                                If ExibirErro Then
                                    MsgBox(String.Format(ML.Valor("TTextBox003"), NomeCampo))
                                End If
                            End Try
                    End Select

                Case eDataType.DTInteger

                    Select Case nFormato
                        Case eFormat.Dinheiro
                            Try
                                ' Boxed as Integer. Currency text written by Validating, such as
                                ' "$12.00", parses back to 12.
                                PegaValor = Integer.Parse(Me.Text, Globalization.NumberStyles.Currency)
                            Catch ex As Exception
                                If ExibirErro Then
                                    MsgBox(String.Format(ML.Valor("TTextBox003"), NomeCampo))
                                End If
                            End Try

                        Case eFormat.Inteiro
                            Try
                                PegaValor = Integer.Parse(Me.Text)
                            Catch ex As Exception
                                If ExibirErro Then
                                    MsgBox(String.Format(ML.Valor("TTextBox003"), NomeCampo))
                                End If
                            End Try

                        Case eFormat.Numero
                            Try
                                PegaValor = Integer.Parse(Me.Text)
                            Catch ex As Exception
                                If ExibirErro Then
                                    MsgBox(String.Format(ML.Valor("TTextBox003"), NomeCampo))
                                End If
                            End Try
                    End Select

                Case eDataType.DTLong

                    Select Case nFormato
                        Case eFormat.Dinheiro
                            Try
                                PegaValor = Long.Parse(Me.Text, Globalization.NumberStyles.Currency)
                            Catch ex As Exception
                                If ExibirErro Then
                                    MsgBox(String.Format(ML.Valor("TTextBox003"), NomeCampo))
                                End If
                            End Try

                        Case eFormat.Inteiro
                            Try
                                PegaValor = Long.Parse(Me.Text)
                            Catch ex As Exception
                                If ExibirErro Then
                                    MsgBox(String.Format(ML.Valor("TTextBox003"), NomeCampo))
                                End If
                            End Try

                        Case eFormat.Numero
                            Try
                                PegaValor = Long.Parse(Me.Text)
                            Catch ex As Exception
                                If ExibirErro Then
                                    MsgBox(String.Format(ML.Valor("TTextBox003"), NomeCampo))
                                End If
                            End Try
                    End Select

                Case eDataType.DTSingle
                    Select Case nFormato
                        Case eFormat.Dinheiro
                            Try
                                ' No rounding here. Text not yet validated returns its full Single
                                ' value, while validated text has already been cut to the
                                ' culture's currency decimals.
                                PegaValor = Single.Parse(Me.Text, Globalization.NumberStyles.Currency)
                            Catch ex As Exception
                                If ExibirErro Then
                                    MsgBox(String.Format(ML.Valor("TTextBox003"), NomeCampo))
                                End If
                            End Try

                        Case eFormat.Inteiro
                            Try
                                ' Returns a Single, using the same widen-and-narrow rounding as
                                ' Validating.
                                PegaValor = CSng(Math.Round(Single.Parse(Me.Text), 0))
                            Catch ex As Exception
                                If ExibirErro Then
                                    MsgBox(String.Format(ML.Valor("TTextBox003"), NomeCampo))
                                End If
                            End Try

                        Case eFormat.Numero
                            Try
                                PegaValor = Single.Parse(Me.Text)
                            Catch ex As Exception
                                If ExibirErro Then
                                    MsgBox(String.Format(ML.Valor("TTextBox003"), NomeCampo))
                                End If
                            End Try
                    End Select

                Case eDataType.DTDate
                    Dim nDateTime As DateTime

                    Select Case nFormato
                        Case eFormat.Data
                            Try
                                nDateTime = DateTime.Parse(Me.Text)
                                ' The time of day is discarded as in Validating, so the returned
                                ' DateTime is at midnight.
                                nDateTime = New DateTime(nDateTime.Year, nDateTime.Month, nDateTime.Day)
                                PegaValor = nDateTime
                            Catch ex As Exception
                                If ExibirErro Then
                                    MsgBox(String.Format(ML.Valor("TTextBox004"), NomeCampo))
                                End If
                            End Try

                        Case eFormat.Hora
                            Try
                                nDateTime = DateTime.Parse(Me.Text)
                                ' The value keeps the minimum date, not the typed one, so only its
                                ' time of day carries meaning.
                                nDateTime = New DateTime(0).AddHours(nDateTime.Hour).AddMinutes(nDateTime.Minute)
                                PegaValor = nDateTime
                            Catch ex As Exception
                                If ExibirErro Then
                                    MsgBox(String.Format(ML.Valor("TTextBox004"), NomeCampo))
                                End If
                            End Try

                        Case eFormat.DataHora
                            Try
                                nDateTime = DateTime.Parse(Me.Text)
                                ' Returns whatever DateTime.Parse gives: seconds are included if
                                ' the text still has them, and a date-only text yields midnight.
                                PegaValor = nDateTime
                            Catch ex As Exception
                                If ExibirErro Then
                                    MsgBox(String.Format(ML.Valor("TTextBox004"), NomeCampo))
                                End If
                            End Try
                    End Select
            End Select

        Else
            ' For every non-string type, empty text is a missing value and is returned as Nothing.
            PegaValor = Nothing
        End If
    End Function

End Class
