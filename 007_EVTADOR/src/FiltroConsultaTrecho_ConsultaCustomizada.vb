''' <summary>
''' Public criteria fields for query excerpts, each left Nothing when unset.
''' </summary>
Public Class FiltroConsultaTrecho_ConsultaCustomizada
    Public CodConsultaTrecho As Integer?
    Public CodConsulta As Integer?
    Public CodTrecho As Integer?
    Public TrechoSQL As String
    Public MaxReg As Integer?

End Class
