Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Holds the parts of a SQL Server connection string, parses them from a string with regular
''' expressions and writes them back with ToString.
''' </summary>
Public Class SQLConnectionString

#Region "Constructor, Destructor and Dispose"

    Public Sub New()

        Server = ""
        User = ""
        Pass = ""

    End Sub
#End Region

#Region "Properties"

    Private Server As String
    Public Property DataSource() As String
        Get
            Return Server
        End Get
        Set(ByVal Value As String)
            Server = Value
        End Set
    End Property

    Private User As String
    Public Property UserName() As String
        Get
            Return User
        End Get
        Set(ByVal Value As String)
            User = Value
        End Set
    End Property

    Private Pass As String
    Public Property Password() As String
        Get
            Return Pass
        End Get
        Set(ByVal Value As String)
            Pass = Value
        End Set
    End Property

    Private FailoverPartner As String = String.Empty
    Public Property Failover() As String
        Get
            Return FailoverPartner
        End Get
        Set(ByVal Value As String)
            FailoverPartner = Value
        End Set
    End Property

    Private Catalog As String = String.Empty
    Public Property InitialCatalog() As String
        Get
            Return Catalog
        End Get
        Set(ByVal Value As String)
            Catalog = Value
        End Set
    End Property

    ''' <summary>
    ''' In seconds. 30 is also used when LoadConnectionString finds no Connect Timeout.
    ''' </summary>
    Private Timeout As Integer = 30
    Public Property ConnectionTimeOut() As Integer
        Get
            Return Timeout
        End Get
        Set(ByVal Value As Integer)
            Timeout = Value
        End Set
    End Property
#End Region

#Region "Public methods"

    ''' <summary>
    ''' Keys are written in a fixed order and Pooling=True always comes last with no semicolon. For
    ''' example, user app, password x and server db1 give "user id=app;password=x;data
    ''' source=db1;Connect Timeout=30;Pooling=True".
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim result As New StringBuilder("")
        result.Append("user id=")
        result.Append(User)
        result.Append(";")

        result.Append("password=")
        result.Append(Pass)
        result.Append(";")

        result.Append("data source=")
        result.Append(Server)
        result.Append(";")

        If FailoverPartner <> String.Empty Then
            result.Append("Failover Partner=")
            result.Append(FailoverPartner)
            result.Append(";")
        End If

        ' A non-empty Failover Partner always writes Initial Catalog too, even as an empty
        ' "Initial Catalog=;".
        If FailoverPartner <> String.Empty OrElse Catalog <> String.Empty Then
            result.Append("Initial Catalog=")
            result.Append(Catalog)
            result.Append(";")
        End If

        result.Append("Connect Timeout=")
        result.Append(Timeout.ToString)
        result.Append(";")

        result.Append("Pooling=True")

        Return result.ToString
    End Function

    ''' <summary>
    ''' Each key is searched on its own, case-insensitively, and a missing key resets its field to
    ''' the default, so every earlier value is replaced. A value is the shortest run of characters
    ''' other than "/" before a ";", so a pair with no trailing semicolon is not read: "Data
    ''' Source=db1;User Id=app;Password=x" gives server db1, user app and an empty password.
    ''' </summary>
    Public Sub LoadConnectionString(ByVal ConnectionString As String)
        'Extrai o usuário
        Dim regex As New Regex("User Id=(?<User>([^/]+?));", RegexOptions.IgnoreCase)
        ' Only the exact "User Id=" spelling matches, ignoring case; "UID=" is left unread and
        ' User becomes empty.
        Dim m As Match = regex.Match(ConnectionString)
        If m.Success Then
            User = m.Result("${User}")
        Else
            User = ""
        End If

        'Extrai a senha
        regex = New Regex("Password=(?<Pwd>([^/]+?));", RegexOptions.IgnoreCase)
        m = regex.Match(ConnectionString)
        If m.Success Then
            Pass = m.Result("${Pwd}")
        Else
            Pass = ""
        End If

        'Extrai a máquina
        regex = New Regex("Data Source=(?<Server>([^/]+?));", RegexOptions.IgnoreCase)
        m = regex.Match(ConnectionString)
        If m.Success Then
            Server = m.Result("${Server}")
        Else
            Server = ""
        End If

        'Extrai o mirroring
        regex = New Regex("Failover Partner=(?<Failover>([^/]+?));", RegexOptions.IgnoreCase)
        m = regex.Match(ConnectionString)
        If m.Success Then
            FailoverPartner = m.Result("${Failover}")
        Else
            FailoverPartner = String.Empty
        End If

        'Extrai catalog
        regex = New Regex("Initial Catalog=(?<Catalog>([^/]+?));", RegexOptions.IgnoreCase)
        m = regex.Match(ConnectionString)
        If m.Success Then
            Catalog = m.Result("${Catalog}")
        Else
            Catalog = String.Empty
        End If

        'Extrai o tempo 
        regex = New Regex("Connect Timeout=(?<Time>(([^/]+?)|([^/]+?)));", RegexOptions.IgnoreCase)
        m = regex.Match(ConnectionString)
        If m.Success Then
            ' Text that is not a whole number makes CInt throw InvalidCastException. Both branches
            ' of the pattern are the same, so any value before the semicolon is captured.
            Timeout = CInt(m.Result("${Time}"))
        Else
            Timeout = 30
        End If

    End Sub
#End Region

End Class
