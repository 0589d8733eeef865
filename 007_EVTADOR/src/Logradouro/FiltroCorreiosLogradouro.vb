Namespace Logradouro
''' <summary>
''' Classe de Filtro Utilizado para Logradouros dos Correios
''' </summary>
Public Class FiltroCorreiosLogradouro

    ''' <summary>
    ''' Blank or Nothing values are skipped. LocNo needs UfeSg. LogNo is a partial match and
    ''' LogNoExato is an exact match.
    ''' </summary>
    Public Property UfeSg As String
    Public Property MunNu As Integer?
    Public Property LogNo As String
    Public Property LogNoExato As String
    Public Property LocNo As String

End Class
End Namespace
