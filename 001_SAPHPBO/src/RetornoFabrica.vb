''' <summary>
''' Pairs an eRetornoFabrica outcome with a message. The parameterless constructor leaves the
''' outcome at Indefinido, which is zero.
''' </summary>
Public Class RetornoFabrica

    Public retorno As eRetornoFabrica
    Public msg As String

    Public Sub New()

    End Sub

    Public Sub New(retorno As eRetornoFabrica)
        Me.retorno = retorno
    End Sub

End Class

Public Enum eRetornoFabrica As Integer
    Indefinido = 0
    Gravou = 1
    Falha = 2
    Cancelado = 3
End Enum
