''' <summary>
''' A plain holder of search criteria with no logic of its own; every field starts as Nothing.
''' </summary>
Public Class FiltroPrescricao
    Public CodApresentacao As Integer?
    Public CodApresentacaoI As Integer?
    Public CodApresentacaoF As Integer?
    Public CodMt As Integer?
    Public CodMtI As Integer?
    Public CodMtF As Integer?
    Public CodMtOrigem As Integer?
    Public CodMtp As Integer?
    Public CodMtpI As Integer?
    Public CodMtpF As Integer?
    Public CodPrescricao As Integer?
    Public CodPrescricaoI As Integer?
    Public CodPrescricaoF As Integer?
    Public CodPrescricaoProcedimento As Integer?
    Public CodPrescricaoProcedimentoI As Integer?
    Public CodPrescricaoProcedimentoF As Integer?
    Public CodUm As Integer?
    Public CodUmI As Integer?
    Public CodUmF As Integer?
    Public CodUmPrescricao As Integer?
    Public CodUmPrescricaoI As Integer?
    Public CodUmPrescricaoF As Integer?
    ''' <summary>
    ''' Decimal? holds quantities as exact base-10 values, so 0.1 plus 0.2 compares equal to 0.3,
    ''' which a Double would not.
    ''' </summary>
    Public Quantidade As Decimal?
    Public QuantidadeI As Decimal?
    Public QuantidadeF As Decimal?
    Public QuantidadePrescrita As Decimal?
    Public QuantidadePrescritaI As Decimal?
    Public QuantidadePrescritaF As Decimal?
    Public Timestamp As Integer?
    Public Uid As String
    ''' <summary>
    ''' The class never creates this list, so it stays Nothing until a caller assigns one; an
    ''' assigned empty list is a different state from Nothing.
    ''' </summary>
    Public ListaCodPrescricaoProcedimento As List(Of Integer)
End Class
