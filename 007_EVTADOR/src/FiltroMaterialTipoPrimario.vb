''' <summary>
''' A plain holder of search criteria with no logic of its own; every field starts as Nothing until
''' a caller sets it.
''' </summary>
Public Class FiltroMaterialTipoPrimario
    Public Ativo As Boolean?
    Public CodMtp As Integer?
    Public CodMtpI As Integer?
    Public CodMtpF As Integer?
    Public CodMtpDiferente As Integer?
    Public CodPadrao As Integer?
    Public CodPadraoI As Integer?
    Public CodPadraoF As Integer?
    Public Dcb As String
    Public Descricao As String
    Public Nome As String
    Public Tipo As Integer?
    Public TipoI As Integer?
    Public TipoF As Integer?
    Public Timestamp As Integer?
    ''' <summary>
    ''' Boolean? has three states, so Nothing here is a distinct value from False.
    ''' </summary>
    Public CodPadraoIsNull As Boolean?
End Class
