''' <summary>
''' Turns an optional minimum and maximum into range text and a display ending in "segundos",
''' overriding the FaixaEtaria members and filling in open ends.
''' </summary>
Public Class MargemDeConfianca
    Inherits FaixaEtaria

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Idade minima
    ''' </summary>
    Public Property IdadeMinima() As Double?

    ''' <summary>
    ''' Idade máxima
    ''' </summary>
    Public Property IdadeMaxima() As Double?

    ''' <summary>
    ''' Rewrites the leading 1 as 0 and Int32.MaxValue as "...", so those examples show "0-30
    ''' segundos" and "10-... segundos". Value must not be Nothing here.
    ''' </summary>
    Overrides ReadOnly Property Display As String
        Get
            Return String.Format(If(Me.Value.StartsWith("1-"), "0" + Me.Value.Substring(1), Me.Value).Replace(int32.MaxValue, "...") + " segundos")
        End Get
    End Property

    ''' <summary>
    ''' A missing or zero minimum becomes 1, and a missing maximum becomes Int32.MaxValue. A maximum
    ''' of 30 alone gives "1-30", a minimum of 10 alone gives "10-2147483647", and both missing
    ''' gives Nothing.
    ''' </summary>
    Overrides ReadOnly Property Value As String
        Get
            Dim sb As New System.Text.StringBuilder
            If Not Me.IdadeMinima.HasValue And Not Me.IdadeMaxima.HasValue Then
                Return Nothing
            Else
                If Me.IdadeMinima.HasValue AndAlso Me.IdadeMinima <> 0 Then
                    sb.Append(Me.IdadeMinima)
                Else
                    sb.Append(1)
                End If
                sb.Append("-")
                If Me.IdadeMaxima.HasValue Then
                    sb.Append(Me.IdadeMaxima)
                Else
                    sb.Append(int32.MaxValue)
                End If
                Return sb.ToString
            End If
        End Get
    End Property

End Class
