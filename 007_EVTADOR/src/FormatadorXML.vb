Imports System.Globalization

''' <summary>
''' Text forms of the TISS XML values that XmlSerializer would not write as the schema wants.
''' </summary>
Public NotInheritable Class FormatadorXML

    Private Sub New()
    End Sub

    ''' <summary>
    ''' st_hora (xs:time): the time of day as HH:mm:ss; the date part is dropped. A time never set
    ''' (Date.MinValue) gives Nothing, so its element is left out.
    ''' </summary>
    Public Shared Function FormatoHora(ByVal hora As Date) As String
        If hora = Date.MinValue Then Return Nothing
        Return hora.ToString("HH:mm:ss", CultureInfo.InvariantCulture)
    End Function
End Class
