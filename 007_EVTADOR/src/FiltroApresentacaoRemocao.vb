''' <summary>
''' Nullable fields let an unset criterion be told apart from a real 0 or date.
''' </summary>
Public Class FiltroApresentacaoRemocao
#Region "Declarações"
    Public CodApresentacao As Nullable(Of Integer)
    Public CodApresentacaoI As Nullable(Of Integer)
    Public CodApresentacaoF As Nullable(Of Integer)
    Public Datahora As Nullable(Of Date)
    Public DatahoraI As Nullable(Of Date)
    Public DatahoraF As Nullable(Of Date)
    Public Timestamp As Nullable(Of Integer)
#End Region
End Class
