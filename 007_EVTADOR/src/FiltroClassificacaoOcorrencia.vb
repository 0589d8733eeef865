''' <summary>
''' Plain holder of three optional criteria, each Nothing until set.
''' </summary>
Public Class FiltroClassificacaoOcorrencia

    Public CodClassificacaoOcorrencia As Nullable(Of Integer)

    Public Nome As String

    Public Ativo As Nullable(Of Boolean)

End Class
