Imports System.Data.SqlClient

''' <summary>
''' Small helpers shared by the business objects. Being a Module, its members are also reached
''' without the BOMisc prefix (Mudou, DataHoraAtual, ValorToString, RemoveAcentos).
''' </summary>
Public Module BOMisc

    ''' <summary>
    ''' Formats that ValorToString applies to dates.
    ''' </summary>
    Public Enum eFormatoData
        DataHora = 0
        Data = 1
    End Enum

    ''' <summary>
    ''' True when the two values differ. Nothing equals only Nothing, so Nothing and 0 count as a
    ''' change. Values of different numeric or enum types are compared by value: 3 and 3L are equal.
    ''' </summary>
    Public Function Mudou(ByVal Valor1 As Object, ByVal Valor2 As Object) As Boolean
        If Valor1 Is Nothing OrElse Valor2 Is Nothing Then Return Not (Valor1 Is Nothing AndAlso Valor2 Is Nothing)
        Return Valor1 <> Valor2
    End Function

    ''' <summary>
    ''' The database server's clock, read through DBMisc. With a Trans the transaction's connection
    ''' is used and oDataBase is ignored.
    ''' </summary>
    Public Function DataHoraAtual(Optional ByVal Trans As Object = Nothing, Optional ByVal oDataBase As Nullable(Of eDatabases) = Nothing) As DateTime
        Return DBMisc.DataHoraAtual(CType(Trans, SqlTransaction), oDataBase)
    End Function

    Public Function RemoveAcentos(ByVal Valor As String) As String
        Return SyleNia.Utils.RemoveAcentos(Valor)
    End Function

    ''' <summary>
    ''' Text of a number without trailing zeros in the decimals: 5,50 gives "5,5" and 5,00 gives "5"
    ''' under a culture that uses the comma. Nothing gives String.Empty.
    ''' </summary>
    Public Function Texto(ByVal Valor As Object) As String
        If Valor Is Nothing OrElse Valor Is DBNull.Value Then Return String.Empty
        Return CDec(Valor).ToString("0.############################")
    End Function

    ''' <summary>
    ''' Text of a field for the change logs. Dates follow Formato; Nothing gives String.Empty.
    ''' </summary>
    Public Function ValorToString(ByVal Valor As Object, Optional ByVal Formato As eFormatoData = eFormatoData.DataHora) As String
        If Valor Is Nothing OrElse Valor Is DBNull.Value Then Return String.Empty
        If TypeOf Valor Is Date Then
            If Formato = eFormatoData.Data Then Return CDate(Valor).ToString("dd/MM/yyyy")
            Return CDate(Valor).ToString("dd/MM/yyyy HH:mm:ss")
        End If
        Return Valor.ToString()
    End Function

    ''' <summary>
    ''' Keeps only the digits: "(11) 98765-4321" gives "11987654321".
    ''' </summary>
    Public Function SomenteDigitos(ByVal Valor As String) As String
        If Valor Is Nothing Then Return String.Empty
        Return New String(Valor.Where(Function(c) Char.IsDigit(c)).ToArray())
    End Function

    ''' <summary>
    ''' The date at midnight. A DBNull or Nothing value throws, as CDate does.
    ''' </summary>
    Public Function TruncaDia(ByVal Valor As Object) As Date
        Return CDate(Valor).Date
    End Function

    ''' <summary>
    ''' Name in a form fit for comparison: trimmed, upper case and without accents, so " São Paulo"
    ''' gives "SAO PAULO". Nothing stays Nothing.
    ''' </summary>
    Public Function Normaliza(ByVal Valor As String) As String
        If Valor Is Nothing Then Return Nothing
        Return RemoveAcentos(Valor.Trim()).ToUpper()
    End Function

End Module
