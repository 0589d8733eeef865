''' <summary>
''' Phone location result; GtLoc returns it with every property at its default when a lookup fails.
''' </summary>
Public Class GtLocResposta
    Public Property Id As Guid?
    Public Property Telefone As String
    Public Property Datahora As DateTime
    Public Property Latitude As Double
    Public Property Longitude As Double
    Public Property Raio As Decimal
    Public Property Erro As String
End Class
