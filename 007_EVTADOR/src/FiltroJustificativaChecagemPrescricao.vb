''' <summary>
''' Nome has no HasValue; Nothing is its unset state. Ativo is three-state.
''' </summary>
Public Class FiltroJustificativaChecagemPrescricao
#Region "Declarações"
    Public CodJcp As Nullable(Of Integer)
    Public CodJcpI As Nullable(Of Integer)
    Public CodJcpF As Nullable(Of Integer)
    Public Nome As String
    Public Timestamp As Nullable(Of Integer)
    Public Ativo As Nullable(Of Boolean)
#End Region
End Class
