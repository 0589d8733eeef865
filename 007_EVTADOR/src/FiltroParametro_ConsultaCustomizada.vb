''' <summary>
''' Filter for custom-query parameters. Every field is nullable, so any field can be left unset.
''' </summary>
Public Class FiltroParametro_ConsultaCustomizada
    Public CodConsultaParametro As Integer?
    Public CodConsulta As Integer?
    Public CodParametro As Integer?
    Public NomeParametro As String
    Public RotuloParametro As String
    Public CodTipoParametro As Integer?
    Public CodFormaParametro As Integer?
    Public Obrigatorio As Boolean?
    Public MenorData As Date?
    Public MenorDataI As Date?
    Public MenorDataF As Date?
    Public MaiorData As Date?
    Public MaiorDataI As Date?
    Public MaiorDataF As Date?
    Public MenorDecimal As Decimal?
    Public MenorDecimalI As Decimal?
    Public MenorDecimalF As Decimal?
    Public MaiorDecimal As Decimal?
    Public MaiorDecimalI As Decimal?
    Public MaiorDecimalF As Decimal?
    Public ConsultaOrigemCombo As String
    Public MaxReg As Integer?

End Class
