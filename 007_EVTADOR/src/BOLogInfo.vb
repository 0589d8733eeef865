''' <summary>
''' Pairs a user code with an operation value, both set by the constructor.
''' </summary>
Public Class BOLogInfo
    Public CodUsuario As Integer?
    Public Operacao As eOperacoes
    Public Sub New(Usuario As Integer?, nOperacao As eOperacoes)
        CodUsuario = Usuario
        Operacao = nOperacao
    End Sub

End Class
