''' <summary>
''' Observacoes is a String and defaults to Nothing, not to an empty string.
''' </summary>
Public Class FiltroProtocoloProcedimento
    Public CodConduta As Integer?
    Public CodCondutaI As Integer?
    Public CodCondutaF As Integer?
    Public CodProcedimentoTipo As Integer?
    Public CodProcedimentoTipoI As Integer?
    Public CodProcedimentoTipoF As Integer?
    Public CodProtocoloProcedimento As Integer?
    Public CodProtocoloProcedimentoI As Integer?
    Public CodProtocoloProcedimentoF As Integer?
    Public Observacoes As String
    Public Timestamp As Integer?
End Class
