''' <summary>
''' Public criteria fields for parameter types; unset values stay Nothing.
''' </summary>
Public Class FiltroParametroTipo_ConsultaCustomizada
    Public CodTipoParametro As Integer?
    Public DescrTipoParametro As String
    Public MaxReg As Integer?

End Class
