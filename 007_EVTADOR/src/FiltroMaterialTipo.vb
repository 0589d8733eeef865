''' <summary>
''' Ativo, ExigeLote, ExigeValidade, UsoAtendimento and UsoPrescrito are Boolean?, so each can be
''' unset, True or False.
''' </summary>
Public Class FiltroMaterialTipo
#Region "Declarações"
    Public Ativo As Nullable(Of Boolean)
    Public CodApresentacao As Nullable(Of Integer)
    Public CodApresentacaoI As Nullable(Of Integer)
    Public CodApresentacaoF As Nullable(Of Integer)
    Public CodMt As Nullable(Of Integer)
    Public CodMtI As Nullable(Of Integer)
    Public CodMtF As Nullable(Of Integer)
    Public CodUm As Nullable(Of Integer)
    Public CodUmI As Nullable(Of Integer)
    Public CodUmF As Nullable(Of Integer)
    Public CodUmPrescricao As Nullable(Of Integer)
    Public CodUmPrescricaoI As Nullable(Of Integer)
    Public CodUmPrescricaoF As Nullable(Of Integer)
    ''' <summary>
    ''' Codigo, Descricao and Nome are Strings, and Nothing is their unset state.
    ''' </summary>
    Public Codigo As String
    Public Descricao As String
    Public ExigeLote As Nullable(Of Boolean)
    Public ExigeValidade As Nullable(Of Boolean)
    Public Nome As String
    ''' <summary>
    ''' Qtd is Decimal, so fractional amounts compare exactly.
    ''' </summary>
    Public Qtd As Nullable(Of Decimal)
    Public QtdI As Nullable(Of Decimal)
    Public QtdF As Nullable(Of Decimal)
    Public Tipo As Nullable(Of Integer)
    Public TipoI As Nullable(Of Integer)
    Public TipoF As Nullable(Of Integer)
    Public TipoConsumo As Nullable(Of Integer)
    Public TipoConsumoI As Nullable(Of Integer)
    Public TipoConsumoF As Nullable(Of Integer)
    Public UsoAtendimento As Nullable(Of Boolean)
    Public UsoPrescrito As Nullable(Of Boolean)
    Public Timestamp As Nullable(Of Integer)
#End Region

End Class
