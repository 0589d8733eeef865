''' <summary>
''' Ativo has three states: Nothing, True and False. Nome is a String, and Nothing is its unset
''' state.
''' </summary>
Public Class FiltroEstoque
#Region "Declarações"
    Public Ativo As Nullable(Of Boolean)
    Public CodBase As Nullable(Of Integer)
    Public CodBaseI As Nullable(Of Integer)
    Public CodBaseF As Nullable(Of Integer)
    Public CodEquipe As Nullable(Of Integer)
    Public CodEquipeI As Nullable(Of Integer)
    Public CodEquipeF As Nullable(Of Integer)
    Public CodEstoque As Nullable(Of Integer)
    Public CodEstoqueI As Nullable(Of Integer)
    Public CodEstoqueF As Nullable(Of Integer)
    Public Nome As String
    Public Tipo As Nullable(Of Integer)
    Public TipoI As Nullable(Of Integer)
    Public TipoF As Nullable(Of Integer)
    Public Timestamp As Nullable(Of Integer)
#End Region
End Class
