Public Class FiltroFuncaoProfissional
    Public CodFp As Integer?
    Public CodFpI As Integer?
    Public CodFpF As Integer?
    Public Integrante As Boolean?
    Public MaxDomingos As Integer?
    Public MaxDomingosI As Integer?
    Public MaxDomingosF As Integer?
    Public MaxSabados As Integer?
    Public MaxSabadosI As Integer?
    Public MaxSabadosF As Integer?
    Public Nome As String
    Public NomeCurto As String
    Public NroHorasMensais As Integer?
    Public NroHorasMensaisI As Integer?
    Public NroHorasMensaisF As Integer?
    Public Obrigatorio As Boolean?
    Public PodeTrabalharMais As Boolean?
    ''' <summary>
    ''' Single allows fractional values such as 1.5, unlike the Integer? criteria around it.
    ''' </summary>
    Public TempoDescansoHoras As Single?
    Public TempoDescansoHorasI As Single?
    Public TempoDescansoHorasF As Single?
    Public SomenteParaGeracaoEscalas As Boolean?
    Public Timestamp As Integer?
End Class
