''' <summary>
''' Holds one event's time, type, description, odometer and fuel text, plus a gravado flag.
''' </summary>
Public Class EventoCache
    Public dh As DateTime
    Public evento As Enumeradores.eEventos
    Public descricao As String
    Public odometro As String
    Public combustivel As String
    Public Property gravado As Boolean

End Class
