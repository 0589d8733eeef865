''' <summary>
''' Holds two nullable dates, DataInicio and DataFim, each starting unset.
''' </summary>
Public Class DataReports
    Public Property DataInicio As DateTime?
    Public Property DataFim As DateTime?

    Public Sub New()

    End Sub


End Class
