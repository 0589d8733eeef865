''' <summary>
''' Holds an optional code and a message; ToString gives "(5) text" when Codigo is set, or the
''' message alone otherwise.
''' </summary>
Public Class BOTerceirizadaErro

    Public Property Codigo As Integer?
    Public Property Mensagem As String

    Public Overrides Function ToString() As String
        If Codigo.HasValue Then
            Return $"({Codigo}) {Mensagem}"
        Else
            Return Mensagem
        End If
    End Function

End Class
