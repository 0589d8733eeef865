''' <summary>
''' One database version script applied (SAPH_VERSOESDB), keyed by Versao. DBSaphVersoesdb reads
''' and removes it in Producao.
''' </summary>
Public Class BOSaphVersoesdb

    ''' <summary>
    ''' BOReturnmessage, BOTipoCliente and BOTipoEquipe each carry a CurrentDB value, but this class
    ''' has none, so nothing on an instance chooses the database.
    ''' </summary>
    Protected Friend _Arquivo As String
    Protected Friend _Conexao As String
    Protected Friend _Descricao As String
    Protected Friend _Dh As Date?
    Protected Friend _Resultado As String
    Protected Friend _Versao As String

#Region "Propriedades"

    Public Property Arquivo() As String
        Get
            Return _Arquivo
        End Get
        Set(ByVal Value As String)
            _Arquivo = Value
        End Set
    End Property

    Public Property Conexao() As String
        Get
            Return _Conexao
        End Get
        Set(ByVal Value As String)
            _Conexao = Value
        End Set
    End Property

    Public Property Descricao() As String
        Get
            Return _Descricao
        End Get
        Set(ByVal Value As String)
            _Descricao = Value
        End Set
    End Property

    Public Property Dh() As Date?
        Get
            Return _Dh
        End Get
        Set(ByVal Value As Date?)
            _Dh = Value
        End Set
    End Property

    Public Property Resultado() As String
        Get
            Return _Resultado
        End Get
        Set(ByVal Value As String)
            _Resultado = Value
        End Set
    End Property

    Public Property Versao() As String
        Get
            Return _Versao
        End Get
        Set(ByVal Value As String)
            _Versao = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The version string is passed exactly as given. This object's Versao field is not consulted
    ''' for the lookup, and the Boolean comes straight from DBSaphVersoesdb.Carrega.
    ''' </summary>
    Public Function Carrega(ByVal Versao As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBSaphVersoesdb.Carrega(Me, Versao, Trans)
    End Function

    ''' <summary>
    ''' Because the method is Shared, it needs no instance. Filtro, nMaxReg (default 0) and Trans
    ''' are all passed on unchanged.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroSaphVersoesdb, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOSaphVersoesdb()
        Return DBSaphVersoesdb.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' Only Me and Trans are passed, so the row to delete can be identified only from this object's
    ''' fields. The class has no Salva counterpart.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        DBSaphVersoesdb.Remove(Me, Trans)
    End Sub

End Class
