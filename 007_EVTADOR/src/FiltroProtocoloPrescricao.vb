''' <summary>
''' A plain holder of search criteria with no logic of its own; every field starts as Nothing.
''' </summary>
Public Class FiltroProtocoloPrescricao
    Public CodApresentacao As Integer?
    Public CodApresentacaoI As Integer?
    Public CodApresentacaoF As Integer?
    Public CodMt As Integer?
    Public CodMtI As Integer?
    Public CodMtF As Integer?
    Public CodMtp As Integer?
    Public CodMtpI As Integer?
    Public CodMtpF As Integer?
    Public CodProtocoloProcedimento As Integer?
    Public CodProtocoloProcedimentoI As Integer?
    Public CodProtocoloProcedimentoF As Integer?
    Public CodProtocoloPrescricao As Integer?
    Public CodProtocoloPrescricaoI As Integer?
    Public CodProtocoloPrescricaoF As Integer?
    Public CodUnidade As Integer?
    Public CodUnidadeI As Integer?
    Public CodUnidadeF As Integer?
    Public CodUnidadePrescricao As Integer?
    Public CodUnidadePrescricaoI As Integer?
    Public CodUnidadePrescricaoF As Integer?
    ''' <summary>
    ''' Quantities are Decimal? so values such as 2.5 are kept exactly, without binary rounding.
    ''' </summary>
    Public Quantidade As Decimal?
    Public QuantidadeI As Decimal?
    Public QuantidadeF As Decimal?
    Public QuantidadeSugerida As Decimal?
    Public QuantidadeSugeridaI As Decimal?
    Public QuantidadeSugeridaF As Decimal?
    Public Timestamp As Integer?
End Class
