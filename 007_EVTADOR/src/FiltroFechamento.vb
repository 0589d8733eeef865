Public Class FiltroFechamento
    Public CodFechamento As Integer?
    Public CodFechamentoI As Integer?
    Public CodFechamentoF As Integer?
    Public CodSingular As Integer?
    Public CodSingularI As Integer?
    Public CodSingularF As Integer?
    Public CodUsuario As Integer?
    Public CodUsuarioI As Integer?
    Public CodUsuarioF As Integer?
    Public [Data] As Date?
    Public DataI As Date?
    Public DataF As Date?
    Public DataBase As Date?
    Public DataBaseI As Date?
    Public DataBaseF As Date?
    Public Exclusoes As Integer?
    Public ExclusoesI As Integer?
    Public ExclusoesF As Integer?
    Public Inclusoes As Integer?
    Public InclusoesI As Integer?
    Public InclusoesF As Integer?
    Public Total As Integer?
    Public TotalI As Integer?
    Public TotalF As Integer?
    Public Nome As String
End Class
