''' <summary>
''' Client type. CurrentDB tells DBTipoCliente which database Carrega, Salva and Remove use.
''' </summary>
Public Class BOTipoCliente

    ''' <summary>
    ''' Each instance defaults to Producao. The value is stored only on this object and travels with
    ''' Me when Carrega, Salva or Remove hand it over.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

    ''' <summary>
    ''' Boolean? fields have three states. In VB an If on a Nothing Boolean? takes the False branch,
    ''' so use HasValue to tell an unset flag from False.
    ''' </summary>
    Protected Friend _Ativo As Boolean?
    Protected Friend _CodTipoCl As Integer?
    Protected Friend _DireitoEscrita As Boolean?
    Protected Friend _EnviarTermo As Integer?
    Protected Friend _HabilitaAbaFaturamento As Boolean?
    Protected Friend _Nome As String
    Protected Friend _Obs As String
    ''' <summary>
    ''' Pf and Pj are independent flags. Nothing here stops both from being True or both from being
    ''' Nothing.
    ''' </summary>
    Protected Friend _Pf As Boolean?
    Protected Friend _Pj As Boolean?
    Protected Friend _Tstamp As Integer?

#Region "Propriedades"

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property

    Public Property Ativo() As Boolean?
        Get
            Return _Ativo
        End Get
        Set(ByVal Value As Boolean?)
            _Ativo = Value
        End Set
    End Property

    Public Property CodTipoCl() As Integer?
        Get
            Return _CodTipoCl
        End Get
        Set(ByVal Value As Integer?)
            _CodTipoCl = Value
        End Set
    End Property

    Public Property DireitoEscrita() As Boolean?
        Get
            Return _DireitoEscrita
        End Get
        Set(ByVal Value As Boolean?)
            _DireitoEscrita = Value
        End Set
    End Property

    Public Property EnviarTermo() As Integer?
        Get
            Return _EnviarTermo
        End Get
        Set(ByVal Value As Integer?)
            _EnviarTermo = Value
        End Set
    End Property

    Public Property HabilitaAbaFaturamento() As Boolean?
        Get
            Return _HabilitaAbaFaturamento
        End Get
        Set(ByVal Value As Boolean?)
            _HabilitaAbaFaturamento = Value
        End Set
    End Property

    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal Value As String)
            _Nome = Value
        End Set
    End Property

    Public Property Obs() As String
        Get
            Return _Obs
        End Get
        Set(ByVal Value As String)
            _Obs = Value
        End Set
    End Property

    Public Property Pf() As Boolean?
        Get
            Return _Pf
        End Get
        Set(ByVal Value As Boolean?)
            _Pf = Value
        End Set
    End Property

    Public Property Pj() As Boolean?
        Get
            Return _Pj
        End Get
        Set(ByVal Value As Boolean?)
            _Pj = Value
        End Set
    End Property

    Public Property Tstamp() As Integer?
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Integer?)
            _Tstamp = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' CodTipoCl is taken as a non-nullable argument and passed on. The object's own CodTipoCl
    ''' property is not used to choose the row.
    ''' </summary>
    Public Function Carrega(ByVal CodTipoCl As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBTipoCliente.Carrega(Me, CodTipoCl, Trans)
    End Function

    ''' <summary>
    ''' Being Shared, this method has no instance CurrentDB to read. The database therefore comes
    ''' from UseDB, which defaults to Producao whatever a loaded object's CurrentDB holds.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroTipoCliente, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOTipoCliente()
        Return DBTipoCliente.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function

    ''' <summary>
    ''' Salva and Remove send the whole object, so DBTipoCliente sees the fields as they stand,
    ''' including any that are Nothing.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        DBTipoCliente.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        DBTipoCliente.Remove(Me, Trans)
    End Sub

End Class
