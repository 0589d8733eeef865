' Keeps the list of servers the program connects to and persists it as XML. Versao parses and
' orders four-part version numbers. Servidor holds one server's address and its web-service and
' database users, and it stores passwords only in encrypted form, keyed by the lowercased user
' name; the plain SenhaWS and SenhaDB are computed on every get and set and never written.
' ServidorListAdapter loads and saves a whole list of Servidor in one XML file and returns an
' empty list when the folder or file cannot be opened.
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.Xml.Serialization

Public Class Versao
    Implements IComparable
    Private ReadOnly _numero As String
    Private ReadOnly _valores As Integer()

    Public ReadOnly Property Valores As Integer()
        Get
            Return _valores
        End Get
    End Property

    ''' <summary>
    ''' Only the first four dot-separated parts are parsed. "1.2.3" fails, while "1.2.3.4.5" is
    ''' accepted with the fifth part ignored, though ToString still returns the full text. A null,
    ''' missing or non-numeric part ends in the same ApplicationException, since the Catch turns
    ''' every error into it.
    ''' </summary>
    Public Sub New(ByVal numero As String)
        Try
            Dim t As String() = numero.Split("."c)
            _valores = New Integer() {Integer.Parse(t(0)), Integer.Parse(t(1)), Integer.Parse(t(2)), Integer.Parse(t(3))}
            _numero = numero
        Catch
            Throw New ApplicationException("Números de versão devem estar no formato '9.9.9.9'")
        End Try

    End Sub


    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim b As Versao = DirectCast(obj, Versao)
        Dim x As Integer = 0
        Do While x <= 3
            If _valores(x) > b.Valores(x) Then
                Return 1
            ElseIf _valores(x) < b.Valores(x) Then
                Return -1
            End If
            x += 1
        Loop
        Return 0
    End Function

    Public Function Entre(ByVal menor As Versao, ByVal maior As Versao) As Boolean
        'Verifica Se está entre'
        If menor IsNot Nothing AndAlso Me.CompareTo(menor) = -1 Then
            Return False
        ElseIf maior IsNot Nothing AndAlso Me.CompareTo(maior) <> -1 Then
            Return False
        End If

        Return True
    End Function

    Public Overrides Function ToString() As String
        Return _numero
    End Function
End Class

''' <summary>
''' ID is read-only, so XmlSerializer neither writes nor reads it. Every new instance, including one
''' built while a file loads, takes the next value of idCounter.
''' </summary>
Public Class Servidor
    Private _popupPaciente As Boolean
    Private _id As Integer
    <XmlIgnore()> _
    Private _ativo As Boolean
    Private _nome As String
    Private _alarme As Boolean
    Private _endereco As String
    Private _usuarioWS As String
    Private _usuarioDB As String
    Private _senhaDBCrypt As String
    Private _senhaWSCrypt As String
    ''' <summary>
    ''' Shared and never reset, so IDs keep rising across repeated loads and are valid only within
    ''' the running process.
    ''' </summary>
    Private Shared idCounter As Integer = 0

    Public Sub New()
        _id = idCounter
        idCounter += 1
    End Sub

    <XmlIgnore()> _
    Public ReadOnly Property StatusText() As String
        Get
            If _ativo Then
                Return "Ativo"
            Else
                Return "Inativo"
            End If
        End Get
    End Property

    <XmlIgnore()> _
    Public ReadOnly Property StatusColor() As Color
        Get
            If _ativo Then
                Return Color.Green
            Else
                Return Color.Red
            End If
        End Get
    End Property

    Public Property PopUpPaciente() As Boolean
        Get
            Return _popupPaciente
        End Get
        Set(ByVal value As Boolean)
            _popupPaciente = value
        End Set
    End Property

    Public ReadOnly Property ID() As Integer
        Get
            Return _id
        End Get
    End Property

    Public Property Ativo() As Boolean
        Get
            Return _ativo
        End Get
        Set(ByVal value As Boolean)
            If value = _ativo Then Exit Property

            _ativo = value
        End Set
    End Property

    Public Property Nome() As String
        Get
            Return _nome
        End Get
        Set(ByVal value As String)
            _nome = value
        End Set
    End Property

    Public Property Alarme() As Boolean
        Get
            Return _alarme
        End Get
        Set(ByVal value As Boolean)
            _alarme = value
        End Set
    End Property

    Public Property Endereco() As String
        Get
            Return _endereco
        End Get
        Set(ByVal value As String)
            _endereco = value
        End Set
    End Property

    ''' <summary>
    ''' Changing the user blanks the stored WS password, because the user name is the encryption key
    ''' and old ciphertext could no longer be read back. The empty value becomes an empty
    ''' SenhaWSCrypt. Set the user before the password.
    ''' </summary>
    Public Property UsuarioWS() As String
        Get
            Return _usuarioWS
        End Get
        Set(ByVal value As String)
            _usuarioWS = value
            SenhaWS = String.Empty
        End Set
    End Property

    ''' <summary>
    ''' Same rule as UsuarioWS, for the database password.
    ''' </summary>
    Public Property UsuarioDB() As String
        Get
            Return _usuarioDB
        End Get
        Set(ByVal value As String)
            _usuarioDB = value
            SenhaDB = String.Empty
        End Set
    End Property

    ''' <summary>
    ''' Decrypted on every access from SenhaWSCrypt with UsuarioWS as key; it is empty while either
    ''' of them is empty.
    ''' </summary>
    <XmlIgnore()> _
    Public Property SenhaWS() As String
        Get
            Return DecryptSenha(UsuarioWS, SenhaWSCrypt)
        End Get
        Set(ByVal value As String)
            SenhaWSCrypt = EncryptSenha(UsuarioWS, value)
        End Set
    End Property

    <XmlIgnore()> _
    Public Property SenhaDB() As String
        Get
            Return DecryptSenha(UsuarioDB, SenhaDBCrypt)
        End Get
        Set(ByVal value As String)
            SenhaDBCrypt = EncryptSenha(UsuarioDB, value)
        End Set
    End Property

    ''' <summary>
    ''' XmlSerializer follows declaration order, so saved files list the crypt elements after
    ''' UsuarioWS and UsuarioDB. On load, the user setters that blank them therefore run before the
    ''' stored values arrive. Moving these properties above the user ones would wipe both passwords
    ''' on every load.
    ''' </summary>
    Public Property SenhaDBCrypt() As String
        Get
            Return _senhaDBCrypt
        End Get
        Set(ByVal value As String)
            _senhaDBCrypt = value
        End Set
    End Property

    Public Property SenhaWSCrypt() As String
        Get
            Return _senhaWSCrypt
        End Get
        Set(ByVal value As String)
            _senhaWSCrypt = value
        End Set
    End Property

    ''' <summary>
    ''' The key is lowercased, so users "Admin" and "admin" read the same password. An empty key or
    ''' ciphertext returns an empty string without touching Cryptography.
    ''' </summary>
    Public Function DecryptSenha(ByVal chave As String, ByVal senha As String) As String
        If String.IsNullOrEmpty(chave) Then Return ""
        If String.IsNullOrEmpty(senha) Then Return ""

        Try
            Dim crypt As New Cryptography() With {.SetPassword = chave.ToLower()}
            Return crypt.DecryptString(senha)
        Catch ex As Exception
            Return senha
        End Try
    End Function

    ''' <summary>
    ''' Uses the same lowercased key as DecryptSenha. An empty user or password yields an empty
    ''' string, which is how the user setters clear a password.
    ''' </summary>
    Public Function EncryptSenha(ByVal chave As String, ByVal senha As String) As String
        If String.IsNullOrEmpty(chave) Then Return ""
        If String.IsNullOrEmpty(senha) Then Return ""

        Try
            Dim crypt As New Cryptography() With {.SetPassword = chave.ToLower()}
            Return crypt.EncryptString(senha)
        Catch ex As Exception
            Return senha
        End Try
    End Function

    Public Shared Function EncontraServidorPeloId(ByVal Servidores As List(Of Servidor), ByVal id As Integer) As Servidor
        For Each s In Servidores
            If s.ID = id Then Return s
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Address and user are matched without regard to case, but Senha is compared with SenhaWSCrypt
    ''' as stored, so pass the encrypted form. And evaluates all three tests, so every entry and
    ''' argument needs a non-null address and user. Returns the first match, or Nothing.
    ''' </summary>
    Public Shared Function EncontraServidor(ByVal Servidores As List(Of Servidor), ByVal Endereco As String, ByVal Usuario As String, ByVal Senha As String) As Servidor
        For Each s In Servidores
            If (s.Endereco.ToUpper = Endereco.ToUpper) And (s.UsuarioWS.ToUpper = Usuario.ToUpper) And _
                    (s.SenhaWSCrypt = Senha) Then
                Return s
            End If
        Next

        Return Nothing
    End Function

End Class

''' <summary>
''' The directory is derived from the file name once, at construction, and each later load or save
''' uses that directory and file.
''' </summary>
Public Class ServidorListAdapter
    Private _dir As String
    Private _path As String

    Public Sub New(ByVal NomeArquivo As String)
        _dir = Path.GetDirectoryName(NomeArquivo)
        _path = NomeArquivo
    End Sub

    ''' <summary>
    ''' Returns an empty list when the folder is missing or the file cannot be opened. A file that
    ''' opens but does not hold a valid list still throws from Deserialize, after Finally has closed
    ''' the stream.
    ''' </summary>
    Public Function CarregaListaServidores() As BindingList(Of Servidor)

        If Directory.Exists(_dir) Then
            Dim stream As TextReader = Nothing
            Dim sucesso As Boolean = OpenFileRead(_path, stream)

            If sucesso Then
                Dim serializer = New System.Xml.Serialization.XmlSerializer(GetType(BindingList(Of Servidor)))
                Dim servidores As BindingList(Of Servidor)
                Try
                    servidores = DirectCast(serializer.Deserialize(stream), BindingList(Of Servidor))
                Finally
                    stream.Close()
                End Try

                Return servidores
            End If
        End If

        Return New BindingList(Of Servidor)
    End Function

    ''' <summary>
    ''' Returns False instead of throwing for argument and IO errors, a missing file or folder among
    ''' them; other errors, such as denied access, propagate.
    ''' </summary>
    Private Function OpenFileRead(ByVal path As String, ByRef stream As TextReader) As Boolean

        Try
            stream = New StreamReader(_path)
            Return True
        Catch ex As Exception When IsOpenFileReadException(ex)

            Return False

        End Try
    End Function

    Private Function IsOpenFileReadException(ByVal ex As Exception) As Boolean
        Return TypeOf ex Is System.ArgumentException OrElse TypeOf ex Is System.ArgumentNullException OrElse TypeOf ex Is System.IO.FileNotFoundException OrElse TypeOf ex Is System.IO.DirectoryNotFoundException OrElse TypeOf ex Is System.IO.IOException
    End Function

    ''' <summary>
    ''' XmlSerializer gives both BindingList and List of Servidor the root element ArrayOfServidor,
    ''' so a file saved by SalvaListaServidores loads through either method.
    ''' </summary>
    Public Function CarregaListaServidoresAsList() As List(Of Servidor)

        If Directory.Exists(_dir) Then
            Dim stream As TextReader = Nothing
            Dim sucesso As Boolean = OpenFileRead(_path, stream)

            If sucesso Then
                Dim serializer = New System.Xml.Serialization.XmlSerializer(GetType(List(Of Servidor)))
                Dim servidores As List(Of Servidor)
                Try
                    servidores = DirectCast(serializer.Deserialize(stream), List(Of Servidor))
                Finally
                    stream.Close()
                End Try

                Return servidores
            End If
        End If

        Return New List(Of Servidor)
    End Function

    ''' <summary>
    ''' Overwrites the whole file with the given list. Only the crypt passwords are written, since
    ''' SenhaWS, SenhaDB and the status properties are XmlIgnore.
    ''' </summary>
    Public Sub SalvaListaServidores(ByVal lista As BindingList(Of Servidor))
        If Not Directory.Exists(_dir) Then
            Directory.CreateDirectory(_dir)
        End If

        Dim serializer As New XmlSerializer(GetType(BindingList(Of Servidor)))
        Dim writer As New StreamWriter(_path)
        serializer.Serialize(writer, lista)
        writer.Close()
    End Sub
End Class
