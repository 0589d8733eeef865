Public Class FiltroDispositivosSemEquipe
    ''' <summary>
    ''' An IMEI has 15 digits and can exceed Integer's maximum of 2,147,483,647, so it is held as a
    ''' String, which also keeps leading zeros.
    ''' </summary>
    Public IMEI As String
    Public Descricao As String
    Public DataHora As DateTime?
    Public DataHoraI As DateTime?
    Public DataHoraF As DateTime?

End Class
