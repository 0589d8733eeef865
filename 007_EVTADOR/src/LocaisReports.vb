''' <summary>
''' Pairs an eTipoLocais value, defaulting to Normal, with an empty Locais string.
''' </summary>
Public Class LocaisReports

    Public Property TipoLocais As eTipoLocais = eTipoLocais.Normal
    Public Property Locais As String = String.Empty

End Class
