''' <summary>
''' Every field is Nullable or a String, so each criterion can be left as Nothing, which stays
''' distinct from zero or an empty string.
''' </summary>
Public Class FiltroNotificacao
    Public CodNotificacao As Integer?
    Public CodNotificacaoI As Integer?
    Public CodNotificacaoF As Integer?
    Public CodCliente As String
    Public Notificacao As String
End Class

Public Class FiltroServicoSolicitante
    Public CodServico As Integer?
    Public CodServicoI As Integer?
    Public CodServicoF As Integer?

    Public CodSolicitante As Integer?
    Public CodSolicitanteI As Integer?
    Public CodSolicitanteF As Integer?

    Public CodSs As Integer?
    Public CodSsI As Integer?
    Public CodSsF As Integer?
    ''' <summary>
    ''' Boolean? holds three states: True, False or Nothing, so leaving it unset differs from
    ''' False.
    ''' </summary>
    Public SolicitanteAtivo As Boolean?
End Class

Public Class FiltroSolicitantesTiposClientes
    Public CodTS As Integer?
    Public CodTSI As Integer?
    Public CodTSF As Integer?

    Public CodSolicitante As Integer?
    Public CodSolicitanteI As Integer?
    Public CodSolicitanteF As Integer?

    Public codTipoCL As Integer?
    Public codTipoCLI As Integer?
    Public codTipoCLF As Integer?
End Class
