''' <summary>
''' Groups the query settings nMaxReg, Trans and UseDB, which default to 0, Nothing and Producao.
''' </summary>
Public Class BOConfigConsulta
    Public nMaxReg As Integer = 0
    Public Trans As Object = Nothing
    Public UseDB As eDatabases = eDatabases.Producao
End Class
