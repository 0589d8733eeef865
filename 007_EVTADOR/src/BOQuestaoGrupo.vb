''' <summary>
''' Group of questionnaire questions. Carrega reads from CurrentDB; Salva and Remove write to
''' Producao and to its history table, as DBQuestaoGrupo does.
''' </summary>
Public Class BOQuestaoGrupo

    ''' <summary>
    ''' A new instance starts on Producao. The Shared CarregaArray does not use it and takes UseDB
    ''' instead.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

    ''' <summary>
    ''' The flags are Boolean?, so each holds True, False or no value, and Nothing is not the same
    ''' as False.
    ''' </summary>
    Protected Friend _Ativo As Boolean?
    Protected Friend _Cid101 As Boolean?
    Protected Friend _Cid102 As Boolean?
    Protected Friend _CodQuestaoGrupo As Integer?
    ''' <summary>
    ''' Decisoes, Motivos and TiposAvaliacoes are held as plain strings; nothing in this class
    ''' parses or checks them.
    ''' </summary>
    Protected Friend _Decisoes As String
    Protected Friend _Motivos As String
    Protected Friend _Nome As String
    ''' <summary>
    ''' Ordem is nullable and stored as given; no ordering is enforced here.
    ''' </summary>
    Protected Friend _Ordem As Integer?
    Protected Friend _Sexo As String
    Protected Friend _TipoSocorro1 As Boolean?
    Protected Friend _TipoSocorro2 As Boolean?
    Protected Friend _TiposAvaliacoes As String
    ''' <summary>
    ''' Tstamp is stored and returned as given; this class never reads or changes it.
    ''' </summary>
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

    Public Property Cid101() As Boolean?
        Get
            Return _Cid101
        End Get
        Set(ByVal Value As Boolean?)
            _Cid101 = Value
        End Set
    End Property

    Public Property Cid102() As Boolean?
        Get
            Return _Cid102
        End Get
        Set(ByVal Value As Boolean?)
            _Cid102 = Value
        End Set
    End Property

    Public Property CodQuestaoGrupo() As Integer?
        Get
            Return _CodQuestaoGrupo
        End Get
        Set(ByVal Value As Integer?)
            _CodQuestaoGrupo = Value
        End Set
    End Property

    Public Property Decisoes() As String
        Get
            Return _Decisoes
        End Get
        Set(ByVal Value As String)
            _Decisoes = Value
        End Set
    End Property

    Public Property Motivos() As String
        Get
            Return _Motivos
        End Get
        Set(ByVal Value As String)
            _Motivos = Value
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

    Public Property Ordem() As Integer?
        Get
            Return _Ordem
        End Get
        Set(ByVal Value As Integer?)
            _Ordem = Value
        End Set
    End Property

    Public Property Sexo() As String
        Get
            Return _Sexo
        End Get
        Set(ByVal Value As String)
            _Sexo = Value
        End Set
    End Property

    Public Property TipoSocorro1() As Boolean?
        Get
            Return _TipoSocorro1
        End Get
        Set(ByVal Value As Boolean?)
            _TipoSocorro1 = Value
        End Set
    End Property

    Public Property TipoSocorro2() As Boolean?
        Get
            Return _TipoSocorro2
        End Get
        Set(ByVal Value As Boolean?)
            _TipoSocorro2 = Value
        End Set
    End Property

    Public Property TiposAvaliacoes() As String
        Get
            Return _TiposAvaliacoes
        End Get
        Set(ByVal Value As String)
            _TiposAvaliacoes = Value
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
    ''' The argument hides the CodQuestaoGrupo property. The data layer fills this instance, and its
    ''' Boolean is returned unchanged.
    ''' </summary>
    Public Function Carrega(ByVal CodQuestaoGrupo As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBQuestaoGrupo.Carrega(Me, CodQuestaoGrupo, Trans)
    End Function

    ''' <summary>
    ''' UseDB comes last, after Trans, and defaults to Producao. BOAPPChamado.CarregaArray puts its
    ''' database before Trans, so the two cannot be called the same way by position.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroQuestaoGrupo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOQuestaoGrupo()
        Return DBQuestaoGrupo.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function

    ''' <summary>
    ''' Passes Me and Trans straight through. No field is checked here before the data layer runs.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        DBQuestaoGrupo.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' The same hand-off as Salva. Nothing here checks that CodQuestaoGrupo has a value first.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        DBQuestaoGrupo.Remove(Me, Trans)
    End Sub

End Class
