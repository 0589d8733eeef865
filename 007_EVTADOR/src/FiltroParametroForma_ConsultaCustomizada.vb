''' <summary>
''' Public criteria fields for parameter forms; unset values stay Nothing.
''' </summary>
Public Class FiltroParametroForma_ConsultaCustomizada
    Public CodFormaParametro As Integer?
    Public DescrFormaParametro As String
    Public MaxReg As Integer?

End Class
