Public Class FiltroUnidadeMetrica
    Public Ativo As Boolean?
    Public CodUnidadeMetrica As Integer?
    Public CodUnidadeMetricaI As Integer?
    Public CodUnidadeMetricaF As Integer?
    ''' <summary>
    ''' Fator is Decimal?, so a value such as 0.001 is stored exactly rather than as a binary
    ''' approximation.
    ''' </summary>
    Public Fator As Decimal?
    Public FatorI As Decimal?
    Public FatorF As Decimal?
    Public Nome As String
    Public Simbolo As String
    Public Tipo As Integer?
    Public TipoI As Integer?
    Public TipoF As Integer?
    Public Timestamp As Integer?
End Class
