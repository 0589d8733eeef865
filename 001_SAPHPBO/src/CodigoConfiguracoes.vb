''' <summary>
''' Turns a timestamp into a short base-36 code and checks such codes back. Gerar packs minute,
''' hour, day, month and year into one number and writes it in base 36. Validar decodes the code and
''' accepts it only when the given time is within five minutes of the encoded one.
''' </summary>
Public Class CodigoConfiguracoes

    Private Const caracteresPossiveis As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"

    Private Const fator As Long = 36

    Public Shared Function Gerar(dtNow As DateTime) As String

        ' Digits run minute, hour, day, month, then year, so the minute is the most significant
        ' part.
        Dim str As String = dtNow.Minute.ToString("00") + dtNow.Hour.ToString("00") + dtNow.Day.ToString("00") + dtNow.Month.ToString("00") + dtNow.Year.ToString
        Dim pin As String = String.Empty
        Dim num As Long = Long.Parse(str)
        Do
            ' Emits the least significant base-36 digit first; Validar weights position i by 36^i
            ' to match.
            pin &= CaracteresPossiveis(num Mod Fator)
            num = num \ Fator
        Loop While (num <> 0)

        Return pin.ToUpper
    End Function

    ''' <summary>
    ''' Any exception from a bad character, length or impossible date returns False.
    ''' </summary>
    Public Shared Function Validar(dtNow As DateTime, pin As String) As Boolean

        Try
            pin = pin.ToUpper

            Dim num As Long = 0
            For i As Integer = 0 To pin.Length - 1
                num += caracteresPossiveis.IndexOf(pin(i)) * CLng(Math.Pow(Fator, i))
            Next

            ' Pads to 12 digits to restore a leading zero lost from the minute, so fixed slices
            ' give minute, hour, day, month and year.
            Dim str As String = num.ToString("000000000000")

            Dim dt As New DateTime(Short.Parse(str.Substring(8, 4)), Short.Parse(str.Substring(6, 2)), Short.Parse(str.Substring(4, 2)), Short.Parse(str.Substring(2, 2)), Short.Parse(str.Substring(0, 2)), 0)

            Dim inicio As DateTime = dt.AddMinutes(-5)
            Dim fim As DateTime = dt.AddMinutes(+5)

            ' Both window ends are inclusive.
            If dtNow < inicio OrElse dtNow > fim Then Return False

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
End Class
