' Builds a phone key from only the digits, through BOMisc.SomenteDigitos, keeping the last nine.
' Null or empty input is returned unchanged.
Namespace SOSDaldaren
Public Class BOSOSUtil

    Public Shared Function ChaveTelefone(telefone As String) As String
        Dim tel As String = telefone

        If Not String.IsNullOrEmpty(tel) Then
            tel = BOMisc.SomenteDigitos(tel)

            If tel.Length > 9 Then
                tel = tel.Substring(tel.Length - 9)
            End If
        End If

        Return tel
    End Function

End Class
End Namespace
