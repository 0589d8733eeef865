Imports System.Data.OleDb
Imports System.Reflection
Imports System.ComponentModel
Imports TeldeRex

''' <summary>
''' Shared helper for OLE DB access. A single connection-string object serves the whole process, so
''' changing it affects every later connection.
''' </summary>
Public Class DBControlOLEDB
#Region "Singleton"

    Private Shared oCS As OLEDBConnectionString = New OLEDBConnectionString

    ''' <summary>
    ''' Setting this replaces all four parts at once, and a part not found in the new text becomes
    ''' "". Reading it rebuilds the text from the parts.
    ''' </summary>
    Public Shared Property ConnectionString() As String
        Get
            Return oCS.ToString
        End Get
        Set(ByVal value As String)
            oCS.LoadConnectionString(value)
        End Set
    End Property

    ''' <summary>
    ''' Changes only the user part and leaves provider, data source and password as they are.
    ''' </summary>
    Public Shared Property User() As String
        Get
            Return oCS.UserName()
        End Get
        Set(ByVal value As String)
            oCS.UserName() = value
        End Set
    End Property
    Public Shared Property Password() As String
        Get
            Return oCS.Password()
        End Get
        Set(ByVal value As String)
            oCS.Password() = value
        End Set
    End Property

#End Region

#Region "Métodos Privados"
#End Region

    ''' <summary>
    ''' Returns a connection that is already open. The caller owns it and must hand it to
    ''' ReleaseDBConnection, even on error.
    ''' </summary>
    Public Shared Function GetDBConnection() As OleDbConnection
        ' Mono has no OLE DB: its OleDbConnection throws when built and again from its finalizer, which
        ' ends the process, so none is built there.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then Throw New PlatformNotSupportedException("OLE DB")
        Dim Conn As OleDbConnection = New OleDbConnection(oCS.ToString)
        Conn.Open()
        Return Conn
    End Function
    ''' <summary>
    ''' Accepts Nothing or a connection that was never opened. The caller's variable is always set
    ''' to Nothing afterwards, because it is passed ByRef.
    ''' </summary>
    Public Shared Sub ReleaseDBConnection(ByRef Conn As OleDbConnection)
        Try
            If Conn IsNot Nothing AndAlso Conn.State = ConnectionState.Open Then
                Conn.Close()
            End If
        Catch ex As OleDbException
            Throw ex
        Finally
            If Conn IsNot Nothing Then
                Conn.Dispose()
            End If
            Conn = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Any error raised while closing is swallowed, so this never throws.
    ''' </summary>
    Public Shared Sub FechaDataReader(ByRef oDR As OleDbDataReader)
        Try
            If oDR IsNot Nothing AndAlso Not oDR.IsClosed Then
                oDR.Close()
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' 03-08-2020 Cria um datatable a partir de um List de objetos.
    ''' </summary>
    ''' <typeparam name="T">Tipo do objeto a ser convertido</typeparam>
    ''' <param name="data">Lista a ser convertida em datatable</param>
    ''' <returns>Datatable com os valores da lista de objetos</returns>
    Public Shared Function ConvertListToDataTable(Of T)(data As IList(Of T)) As DataTable
        ' Only public properties of T become columns. Public fields are ignored.
        Dim properties As PropertyDescriptorCollection = TypeDescriptor.GetProperties(GetType(T))
        Dim table As New DataTable()

        For i As Integer = 0 To properties.Count - 1
            Dim prop As PropertyDescriptor = properties(i)
            ' DataTable columns cannot be typed as Nullable(Of X), so the column takes X instead.
            ' For example, an Integer? property becomes an Integer column.
            If prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() Is GetType(Nullable(Of )) Then
                table.Columns.Add(prop.Name, Nullable.GetUnderlyingType(prop.PropertyType))
            Else
                table.Columns.Add(prop.Name, prop.PropertyType)
            End If
        Next

        ' One buffer is reused for every item. Rows.Add copies the values into the new row. An
        ' empty list gives a table with columns but no rows.
        Dim values As Object() = New Object(properties.Count - 1) {}
        For Each item As T In data
            For i As Integer = 0 To values.Length - 1
                values(i) = properties(i).GetValue(item)
            Next
            table.Rows.Add(values)
        Next

        Return table
    End Function

    ''' <summary>
    ''' Faz o copy de uma classe para outra com o mesmo nome
    ''' </summary>
    Public Shared Function PublicInstancePropertiesEqual(Of T As Class, u As Class)(Classe1 As T, Classe2 As u, ByVal ParamArray ignore As String()) As T
        ' Holds the name of the property being copied, so the wrapped error below can name it.
        Dim Valor = String.Empty
        Try
            If Not Classe1 Is Nothing AndAlso Not Classe2 Is Nothing Then
                Dim type1 As Type = GetType(T)
                Dim type2 As Type = GetType(u)
                Dim ignoreList As New List(Of String)(ignore)
                For Each pi As PropertyInfo In type1.GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                    Valor = pi.Name
                    If Not ignoreList.Contains(pi.Name) AndAlso pi.CanWrite AndAlso Not type2.GetProperty(pi.Name) Is Nothing Then
                        Dim Valor1 = type2.GetProperty(pi.Name).GetValue(Classe2, Nothing)
                        Dim Valor2 = type1.GetProperty(pi.Name).GetValue(Classe1, Nothing)
                        ' In VB, "= Nothing" is also true for "", so a source string that is null
                        ' or empty is written as "".
                        If type2.GetProperty(pi.Name).PropertyType.Name.Equals("String") AndAlso type2.GetProperty(pi.Name).GetValue(Classe2, Nothing) = Nothing Then
                            pi.SetValue(Classe1, "", Nothing)
                        Else
                            pi.SetValue(Classe1, type2.GetProperty(pi.Name).GetValue(Classe2, Nothing), Nothing)
                        End If
                    End If
                Next
            End If
            PublicInstancePropertiesEqual = Classe1
        Catch ex As Exception
            Throw New ApplicationException(String.Format("Problema com a propriedade '{0}'", Valor), ex)
        End Try
    End Function

    ''' <summary>
    ''' Sets the session's language and formats. This must run on each new connection before any
    ''' query that relies on these formats.
    ''' </summary>
    Public Shared Sub InicializaVariavesOracle(oConn As OleDbConnection)
        Dim aex As ApplicationException = Nothing
        Try
            'Os NLS's abaixo foram colocados porque no servidor de producao
            'os comandos SQL nao tinham a funcao TO_DATE. Assim, os filtros
            'por data que eram montados StrFiltroDataOl nao funcionavam.
            Dim oCmd As OleDbCommand = New OleDbCommand()
            ' NLS_LANGUAGE is set first, so the more specific settings after it override the
            ' defaults it implies.
            oCmd.CommandText = " ALTER SESSION SET NLS_LANGUAGE = 'BRAZILIAN PORTUGUESE' "
            oCmd.Connection = oConn
            oCmd.ExecuteNonQuery()
            'Esta determinacao e para evitar erros de traducao entre portugues e ingles
            'Inicializar o NLS para a linguagem Portuguesa
            oCmd = New OleDbCommand()
            oCmd.CommandText = " ALTER SESSION SET NLS_DATE_LANGUAGE = 'BRAZILIAN PORTUGUESE' "
            oCmd.Connection = oConn
            oCmd.ExecuteNonQuery()
            'Incializa o NLS para a formatacao utilizada em datas no sistema
            oCmd = New OleDbCommand()
            ' Two-digit year under Oracle's RR rule. For example, '05/03/24' reads as day 5, month
            ' 3.
            oCmd.CommandText = " ALTER SESSION SET NLS_DATE_FORMAT = 'DD/MM/RR' "
            oCmd.Connection = oConn
            oCmd.ExecuteNonQuery()
            'Incializa o NLS para a formatacao utilizada em numeros no sistema
            oCmd = New OleDbCommand()
            ' The first character is the decimal separator and the second the group separator, so
            ' 1234.5 is written 1,234.5.
            oCmd.CommandText = " ALTER SESSION SET NLS_NUMERIC_CHARACTERS = '.,' "
            oCmd.Connection = oConn
            oCmd.ExecuteNonQuery()
            'Incializa o NLS para a formatacao utilizada em moeda no sistema
            oCmd = New OleDbCommand()
            oCmd.CommandText = " ALTER SESSION SET NLS_CURRENCY = 'R$' "
            oCmd.Connection = oConn
            oCmd.ExecuteNonQuery()
        Catch ex As Exception
            aex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCLIENTESOLEDBSingular")), ex)
        End Try
        ' The first failing statement stops the rest, and the error is raised once here.
        If aex IsNot Nothing Then
            Throw aex
        End If
    End Sub
End Class
