''' <summary>
''' Carries optional query criteria as public fields; an unset field stays Nothing.
''' </summary>
Public Class FiltroConsulta
    Public CodConsulta As Integer?
    Public Nome As String
    Public Banco As Integer?
    Public CodDireito As Integer?
    Public Descricao As String
    Public SQLBase As String
    Public Ativo As Boolean?
    Public MaxReg As Integer?

End Class
