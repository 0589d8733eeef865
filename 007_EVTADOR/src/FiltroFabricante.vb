Public Class FiltroFabricante
    Public Ativo As Boolean?
    ''' <summary>
    ''' A CNPJ has 14 digits and may start with zeros, so it is held as a String rather than a
    ''' number.
    ''' </summary>
    Public Cnpj As String
    Public CodFabricante As Integer?
    Public CodFabricanteI As Integer?
    Public CodFabricanteF As Integer?
    Public Nome As String
    Public Timestamp As Integer?
End Class
