''' <summary>
''' Ativo, TipoChecklistIsNotSemCheckList and MaterialTipoAtivo are Boolean?, so each can be unset,
''' True or False.
''' </summary>
Public Class FiltroMaterialEstoque
#Region "Declarações"
    Public Ativo As Nullable(Of Boolean)
    Public CodEstoque As Nullable(Of Integer)
    Public CodEstoqueI As Nullable(Of Integer)
    Public CodEstoqueF As Nullable(Of Integer)
    Public CodMaterialEstoque As Nullable(Of Integer)
    Public CodMaterialEstoqueI As Nullable(Of Integer)
    Public CodMaterialEstoqueF As Nullable(Of Integer)
    Public CodMt As Nullable(Of Integer)
    Public CodMtI As Nullable(Of Integer)
    Public CodMtF As Nullable(Of Integer)
    Public CodUm As Nullable(Of Integer)
    Public CodUmI As Nullable(Of Integer)
    Public CodUmF As Nullable(Of Integer)
    ''' <summary>
    ''' The stock levels are Decimal, so fractional amounts compare exactly.
    ''' </summary>
    Public EstoqueMaximo As Nullable(Of Decimal)
    Public EstoqueMaximoI As Nullable(Of Decimal)
    Public EstoqueMaximoF As Nullable(Of Decimal)
    Public EstoqueMinimo As Nullable(Of Decimal)
    Public EstoqueMinimoI As Nullable(Of Decimal)
    Public EstoqueMinimoF As Nullable(Of Decimal)
    Public PontoReposicao As Nullable(Of Decimal)
    Public PontoReposicaoI As Nullable(Of Decimal)
    Public PontoReposicaoF As Nullable(Of Decimal)
    Public TipoChecklist As Nullable(Of Integer)
    Public TipoChecklistI As Nullable(Of Integer)
    Public TipoChecklistF As Nullable(Of Integer)
    ''' <summary>
    ''' Timestamp is an Integer, the same type SqlSelect casts TSTAMP to.
    ''' </summary>
    Public Timestamp As Nullable(Of Integer)
    ''' <summary>
    ''' Nome is a String, and Nothing is its unset state.
    ''' </summary>
    Public Nome As String
    Public TipoChecklistIsNotSemCheckList As Nullable(Of Boolean)
    Public MaterialTipoAtivo As Nullable(Of Boolean)
#End Region

End Class
