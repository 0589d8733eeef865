Public Class FiltroGpsReferencia
    Public Cod As Integer?
    Public CodI As Integer?
    Public CodF As Integer?
    Public Comentario As String
    Public DataHora As Date?
    Public DataHoraI As Date?
    Public DataHoraF As Date?
    Public Descricao As String
    ''' <summary>
    ''' DataHoraMaiorQue is a single Date? criterion, apart from the DataHoraI and DataHoraF pair.
    ''' </summary>
    Public DataHoraMaiorQue As Date?
End Class
