' Represents one log record that links a generation, a schedule, a responsible user, an inserted
' person, a removed person and an optional observation, together with a time and an operation
' text. The constructor captures the related objects and their codes and stamps the current time.
' Salva checks the required fields and then passes the object to DBEscalaLog. Related objects are
' cached in the _ref fields and rebuilt on demand from the stored codes by the read-only
' properties, so Carrega discards them after each load.
Imports TeldeRex

Public Class BOEscalaLog
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

#Region " Declaração de Campos "


    ''' <summary>
    ''' Each Cod field holds a key, and its _ref partner caches the object for that key. The cache
    ''' may stay Nothing until the constructor or a getter fills it.
    ''' </summary>
    Protected Friend _CodEscala As Integer?
    Protected Friend _refCodEscala As BOEscala

    Protected Friend _CodEscalasGeracao As Integer?
    Protected Friend _refCodEscalasGeracao As BOEscalaGeracao

    Protected Friend _CodEscalasLog As Integer?

    Protected Friend _CodObservacao As Integer?
    Protected Friend _refCodObservacao As BOEscalaObservacao

    Protected Friend _CodPessoaResponsavel As Integer?
    Protected Friend _refCodPessoaResponsavel As BOUsuario

    Protected Friend _CodPessoainserida As Integer?
    Protected Friend _refCodPessoainserida As BOPessoa

    Protected Friend _CodPessoaremovida As Integer?
    Protected Friend _refCodPessoaremovida As BOPessoa

    Protected Friend _HoraAlteracao As DateTime?

    Protected Friend _Operacao As String

#End Region

#Region " Métodos estáticos "

    Public Shared Function CarregaArray(ByVal Filtro As EVTADOR.FiltroEscalaLog, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOEscalaLog()
        Return DBEscalaLog.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

#End Region

#Region " Propriedades de Banco de Dados "

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property

#End Region

#Region " Propriedades "

    Public Property CodEscala() As Integer?
        Get
            Return _CodEscala
        End Get
        Set(ByVal value As Integer?)
            _CodEscala = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the cached BOEscala only when its CodEscalas equals _CodEscala. Otherwise a missing
    ''' cache is built with cacheEscalaGeracao and loaded, and a mismatched one is reloaded in place
    ''' by Carrega. When _CodEscala is Nothing, a fresh empty BOEscala replaces the cache on every
    ''' read. Example: with _CodEscala = 5 and a cached object holding 3, the getter calls
    ''' Carrega(5) on the same instance. cacheEscalaGeracao is used only when a new BOEscala has to
    ''' be constructed.
    ''' </summary>
    Public ReadOnly Property Escala(ByVal cacheEscalaGeracao As BOEscalaGeracao) As BOEscala
        Get
            Dim bCarrega As Boolean = False
            If _refCodEscala Is Nothing Then
                _refCodEscala = New BOEscala(cacheEscalaGeracao)
                _refCodEscala.CurrentDB = _DefaultDB
                bCarrega = True
            End If
            ' These checks run only when nothing was created above. Their order makes sure the <>
            ' comparison below never sees a Nothing operand.
            If (Not bCarrega) And (_CodEscala Is Nothing) Then bCarrega = True
            If (Not bCarrega) And (_refCodEscala.CodEscalas Is Nothing) Then bCarrega = True
            If (Not bCarrega) Then
                If _refCodEscala.CodEscalas <> _CodEscala Then
                    bCarrega = True
                End If
            End If
            If bCarrega Then
                If _CodEscala Is Nothing Then
                    _refCodEscala = New BOEscala(cacheEscalaGeracao)
                    _refCodEscala.CurrentDB = _DefaultDB
                Else
                    _refCodEscala.CurrentDB = _DefaultDB
                    _refCodEscala.Carrega(CType(_CodEscala, Integer))
                End If
            End If
            Return _refCodEscala
        End Get
    End Property


    Public Property CodEscalasGeracao() As Integer?
        Get
            Return _CodEscalasGeracao
        End Get
        Set(ByVal value As Integer?)
            _CodEscalasGeracao = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike Escala, this getter does not compare the cached object's code with
    ''' _CodEscalasGeracao. While the code is set, an existing reference is returned as it is,
    ''' including the one passed to the constructor. While the code is Nothing, each read replaces
    ''' the reference with a new empty BOEscalaGeracao.
    ''' </summary>
    Public ReadOnly Property EscalaGeracao() As BOEscalaGeracao
        Get
            Dim bCarrega As Boolean = False
            If _refCodEscalasGeracao Is Nothing Then
                _refCodEscalasGeracao = New BOEscalaGeracao()
                _refCodEscalasGeracao.CurrentDB = _DefaultDB
                bCarrega = True
            End If
            If (Not bCarrega) And (_CodEscalasGeracao Is Nothing) Then bCarrega = True
            If bCarrega Then

                If _CodEscalasGeracao Is Nothing Then
                    _refCodEscalasGeracao = New BOEscalaGeracao()
                    _refCodEscalasGeracao.CurrentDB = _DefaultDB
                Else
                    _refCodEscalasGeracao.CurrentDB = _DefaultDB
                    _refCodEscalasGeracao.Carrega(CType(_CodEscalasGeracao, Integer))
                End If

            End If
            Return _refCodEscalasGeracao
        End Get
    End Property

    Public Property CodEscalasLog() As Integer?
        Get
            Return _CodEscalasLog
        End Get
        Set(ByVal value As Integer?)
            _CodEscalasLog = value
        End Set
    End Property

    Public Property CodObservacao() As Integer?
        Get
            Return _CodObservacao
        End Get
        Set(ByVal value As Integer?)
            _CodObservacao = value
        End Set
    End Property

    ''' <summary>
    ''' Never reads the database. With no observation code it returns Nothing. Otherwise it can only
    ''' fill the cache from BOEscalaGeracao.LatestEscala.CacheObservacoes, indexed by this record's
    ''' schedule code and keyed by the observation code.
    ''' </summary>
    Public ReadOnly Property EscalaObservacao() As BOEscalaObservacao
        Get
            If _CodObservacao Is Nothing Then
                Return Nothing
            End If
            ' The lookup runs only while no reference is cached. If the schedule has no cache
            ' entry or the key is absent, the current reference is returned, possibly Nothing, and
            ' the lookup is tried again on the next read.
            If _refCodObservacao Is Nothing AndAlso BOEscalaGeracao.LatestEscala.CacheObservacoes(_CodEscala) IsNot Nothing AndAlso
                BOEscalaGeracao.LatestEscala.CacheObservacoes(_CodEscala).ContainsKey(_CodObservacao) Then

                _refCodObservacao = BOEscalaGeracao.LatestEscala.CacheObservacoes(_CodEscala).Item(_CodObservacao)

            End If
            Return _refCodObservacao
        End Get
    End Property


    Public Property CodPessoaResponsavel() As Integer?
        Get
            Return _CodPessoaResponsavel
        End Get
        Set(ByVal value As Integer?)
            _CodPessoaResponsavel = value
        End Set
    End Property

    ''' <summary>
    ''' Follows the same reload rule as Escala, comparing the cached user's CodUsuario with
    ''' _CodPessoaResponsavel. A mismatch reloads the existing BOUsuario through Carrega, and a
    ''' Nothing code yields a new empty BOUsuario on every read.
    ''' </summary>
    Public ReadOnly Property Usuario() As BOUsuario
        Get
            Dim bCarrega As Boolean = False
            If _refCodPessoaResponsavel Is Nothing Then
                _refCodPessoaResponsavel = New BOUsuario()
                _refCodPessoaResponsavel.CurrentDB = _DefaultDB
                bCarrega = True
            End If
            If (Not bCarrega) And (_CodPessoaResponsavel Is Nothing) Then bCarrega = True
            If (Not bCarrega) And (_refCodPessoaResponsavel.CodUsuario Is Nothing) Then bCarrega = True
            If (Not bCarrega) Then
                If _refCodPessoaResponsavel.CodUsuario <> _CodPessoaResponsavel Then
                    bCarrega = True
                End If
            End If
            If bCarrega Then
                If _CodPessoaResponsavel Is Nothing Then
                    _refCodPessoaResponsavel = New BOUsuario()
                    _refCodPessoaResponsavel.CurrentDB = _DefaultDB
                Else
                    _refCodPessoaResponsavel.CurrentDB = _DefaultDB
                    _refCodPessoaResponsavel.Carrega(CType(_CodPessoaResponsavel, Integer))
                End If
            End If
            Return _refCodPessoaResponsavel
        End Get
    End Property

    Public Property CodPessoainserida() As Integer?
        Get
            Return _CodPessoainserida
        End Get
        Set(ByVal value As Integer?)
            _CodPessoainserida = value
        End Set
    End Property
    Public Property CodPessoaremovida() As Integer?
        Get
            Return _CodPessoaremovida
        End Get
        Set(ByVal value As Integer?)
            _CodPessoaremovida = value
        End Set
    End Property
    Public Property HoraAlteracao() As DateTime?
        Get
            Return _HoraAlteracao
        End Get
        Set(ByVal value As DateTime?)
            _HoraAlteracao = value
        End Set
    End Property
    Public Property Operacao() As String
        Get
            Return _Operacao
        End Get
        Set(ByVal value As String)
            ' Nothing is accepted here. Only text longer than 100 characters throws, and it throws
            ' before the field changes.
            If value IsNot Nothing AndAlso value.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEscalasLogColOPERACAO"), "100", value))
            End If
            _Operacao = value
        End Set
    End Property

#End Region

#Region " Construtores "

#End Region

#Region " Métodos de Instância "

    ''' <summary>
    ''' Clears every code and cached reference and sets Operacao to an empty string rather than
    ''' Nothing. CurrentDB is kept.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodEscala = Nothing
        _refCodEscala = Nothing
        _CodEscalasGeracao = Nothing
        _refCodEscalasGeracao = Nothing
        _CodEscalasLog = Nothing
        _CodObservacao = Nothing
        _refCodObservacao = Nothing
        _CodPessoaResponsavel = Nothing
        _refCodPessoaResponsavel = Nothing
        _CodPessoainserida = Nothing
        _refCodPessoainserida = Nothing
        _CodPessoaremovida = Nothing
        _refCodPessoaremovida = Nothing
        _HoraAlteracao = Nothing
        _Operacao = String.Empty

    End Sub

#Region " Métodos de Acesso a Dados "

    ''' <summary>
    ''' The result from DBEscalaLog.Carrega is assigned to the function name, so the cleanup below
    ''' still runs before the function returns.
    ''' </summary>
    Public Function Carrega(ByVal CodEscalasLog As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

        Carrega = DBEscalaLog.Carrega(Me, CodEscalasLog, Trans)

        ' Cached objects may belong to the previous codes, so all of them are dropped. The getters
        ' rebuild them from the loaded codes on the next read, except EscalaObservacao, which can
        ' only refill from the LatestEscala cache.
        _refCodEscala = Nothing
        _refCodEscalasGeracao = Nothing
        _refCodObservacao = Nothing
        _refCodPessoaResponsavel = Nothing
        _refCodPessoainserida = Nothing
        _refCodPessoaremovida = Nothing

    End Function


    Public Sub Salva(Optional ByVal Trans As Object = Nothing)

        ' A save requires only the generation code, the time and the operation text. No schedule,
        ' user or person code is required.
        If _CodEscalasGeracao Is Nothing Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasLogColCOD_ESCALAS_GERACAO")))
        If _HoraAlteracao Is Nothing Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasLogColHORA_ALTERACAO")))
        ' VB string equality treats Nothing as equal to String.Empty, so this rejects both an
        ' unset and an empty operation.
        If _Operacao = String.Empty Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasLogColOPERACAO")))

        DBEscalaLog.Salva(Me, Trans)

    End Sub


    Public Sub Remove(Optional ByVal Trans As Object = Nothing)

        ' Only a record whose log code has been set can be removed.
        If _CodEscalasLog Is Nothing Then Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabESCALAS_LOGSingular").ToLower))

        DBEscalaLog.Remove(Me, Trans)

    End Sub

#End Region

#End Region

    ''' <summary>
    ''' This is the only declared constructor, so VB provides no parameterless one and every
    ''' instance is built here. Each related object that is not Nothing is stored both as the cached
    ''' reference and as its code. Passing Nothing for the generation leaves CodEscalasGeracao
    ''' unset, and Salva then throws until it is assigned.
    ''' </summary>
    Public Sub New(_theEscalaGeracao As BOEscalaGeracao, _theOperacao As String, _thePessoaResponsavel As BOUsuario,
                   _theEscala As BOEscala, _thePessoaInserida As BOPessoa,
                   _thePessoaRemovida As BOPessoa, _theObservacao As BOEscalaObservacao)
        ' Assigned through the property so the 100-character limit applies, which means a longer
        ' operation text makes the constructor throw.
        Operacao = _theOperacao
        If _theEscalaGeracao IsNot Nothing Then
            _refCodEscalasGeracao = _theEscalaGeracao
            _CodEscalasGeracao = _theEscalaGeracao.CodEscalasGeracao
        End If
        If _thePessoaResponsavel IsNot Nothing Then
            _refCodPessoaResponsavel = _thePessoaResponsavel
            ' The responsible code is taken from the BOUsuario's CodPessoa and set through the
            ' property. The other codes are written straight to their fields.
            CodPessoaResponsavel = _thePessoaResponsavel.CodPessoa
        End If
        If _theEscala IsNot Nothing Then
            _refCodEscala = _theEscala
            _CodEscala = _theEscala.CodEscalas
        End If
        If _thePessoaInserida IsNot Nothing Then
            _refCodPessoainserida = _thePessoaInserida
            _CodPessoainserida = _thePessoaInserida.CodPessoa
        End If
        If _thePessoaRemovida IsNot Nothing Then
            _refCodPessoaremovida = _thePessoaRemovida
            _CodPessoaremovida = _thePessoaRemovida.CodPessoa
        End If
        If _theObservacao IsNot Nothing Then
            _refCodObservacao = _theObservacao
            _CodObservacao = _theObservacao.CodEscalasObservacoes
        End If
        ' Stamping the time here means HoraAlteracao already passes Salva's required-field check.
        _HoraAlteracao = DateTime.Now
    End Sub
End Class
