' Holds the four parts of an OLE DB connection string: provider, data source, user and password.
' LoadConnectionString pulls each part out of a text with a case-insensitive regular expression.
' ToString writes the parts back in a fixed order. Text produced by ToString loads again into the
' same four values, as long as no value contains ';'.
Imports System.Text
Imports System.Text.RegularExpressions
Public Class OLEDBConnectionString
    Private Provedor As String = ""
    Private Server As String = ""
    Private User As String = ""
    Private Pass As String = ""

    Property Provider() As String
        Get
            Return Provedor
        End Get
        Set(ByVal value As String)
            Provedor = value
        End Set
    End Property

    Property DataSource() As String
        Get
            Return Server
        End Get
        Set(ByVal value As String)
            Server = value
        End Set
    End Property

    Property UserName() As String
        Get
            Return User
        End Get
        Set(ByVal value As String)
            User = value
        End Set
    End Property

    Property Password() As String
        Get
            Return Pass
        End Get
        Set(ByVal value As String)
            Pass = value
        End Set
    End Property
    ''' <summary>
    ''' Every key, the last one included, ends with ';', for example 'Provider=P;data source=S;user
    ''' id=U;password=W;'.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim s As StringBuilder = New StringBuilder("")

        s.Append("Provider=")
        s.Append(Provedor)
        s.Append(";")
        s.Append("data source=")
        s.Append(Server)
        s.Append(";")
        s.Append("user id=")
        s.Append(User)
        s.Append(";")
        s.Append("password=")
        s.Append(Pass)
        s.Append(";")

        ToString = s.ToString()
    End Function
    ''' <summary>
    ''' Every part is reset on each load. A key that is not found becomes an empty string, so
    ''' loading replaces all four values rather than merging with earlier ones.
    ''' </summary>
    Public Sub LoadConnectionString(ByVal ConnectionString As String)
        'Usuario
        Dim UserData As Regex = New Regex("User Id=(?<User>([^;]*?));", RegexOptions.IgnoreCase)
        Dim UserMatch As Match = UserData.Match(ConnectionString)
        If UserMatch.Success Then
            User = UserMatch.Result("${User}")
        Else
            User = ""
        End If

        'Senha
        Dim PwdData As Regex = New Regex("Password=(?<Pwd>([^;]*?));", RegexOptions.IgnoreCase)
        Dim PwdMatch As Match = PwdData.Match(ConnectionString)
        If PwdMatch.Success Then
            Pass = PwdMatch.Result("${Pwd}")
        Else
            Pass = ""
        End If

        'Server/Host/Data Source
        Dim ServerData As Regex = New Regex("Data Source=(?<Server>[^;]*);", RegexOptions.IgnoreCase)
        Dim ServerMatch As Match = ServerData.Match(ConnectionString)
        If ServerMatch.Success Then
            Server = ServerMatch.Result("${Server}")
        Else
            Server = ""
        End If

        'Provider
        Dim ProviderData As Regex = New Regex("Provider=(?<Provedor>([^;]*?));", RegexOptions.IgnoreCase)
        Dim ProviderMatch As Match = ProviderData.Match(ConnectionString)
        If ProviderMatch.Success Then
            Provedor = ProviderMatch.Result("${Provedor}")
        Else
            Provedor = ""
        End If
    End Sub
End Class
