' Links an equipe to a terceirizada and guards that link. Data access goes through
' DBEquipeTerceirizada, while the Equipe and Terceirizada properties load and cache the related
' EVTADOR objects from their keys. Carrega resets both caches so they follow the loaded keys, and
' Salva checks the two foreign keys before saving. The CarregaLista methods pass their list,
' filter, paging and transaction arguments straight to the data layer. PodeIncluirEquipe and
' PodeExcluirEquipe refuse by throwing ApplicationException and allow by returning normally, so
' callers run them before adding or removing a link.
Imports TeldeRex

Public Class BOEquipeTerceirizada
    Protected Friend _CodEquipe As System.Nullable(Of Integer)
    Public Property CodEquipe() As System.Nullable(Of Integer)
        Get
            Return _CodEquipe
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _CodEquipe = Value
        End Set
    End Property

    ''' <summary>
    ''' Cached team for _CodEquipe; ZeraObjeto and Carrega reset it.
    ''' </summary>
    Protected Friend _refCodEquipe As EVTADOR.BOEquipe
    Public ReadOnly Property Equipe() As EVTADOR.BOEquipe
        Get
            ' The getter reloads if nothing is cached, if either key is missing, or if the cached
            ' CodEquipe differs from _CodEquipe. For example, key 7 with a cached team 7 returns
            ' the cache untouched, while key 7 with a cached team 4 reloads team 7 into the same
            ' instance.
            Dim reload As Boolean = False
            If _refCodEquipe Is Nothing Then
                _refCodEquipe = New EVTADOR.BOEquipe
                reload = True
            End If
            If Not reload And Not _CodEquipe.HasValue Then
                reload = True
            End If
            If Not reload And Not _refCodEquipe.CodEquipe.HasValue Then
                reload = True
            End If
            ' AndAlso keeps both .Value reads from running unless the earlier checks proved both
            ' keys have values.
            If Not reload AndAlso _refCodEquipe.CodEquipe.Value <> _CodEquipe.Value Then
                reload = True
            End If
            If reload Then
                ' With no key the result is a new empty team, never Nothing.
                If Not _CodEquipe.HasValue Then
                    _refCodEquipe = New EVTADOR.BOEquipe
                Else
                    _refCodEquipe.Carrega(_CodEquipe.Value)
                End If
            End If
            Return _refCodEquipe
        End Get
    End Property

    Protected Friend _CodEquipeTerceirizada As System.Nullable(Of Integer)
    Public Property CodEquipeTerceirizada() As System.Nullable(Of Integer)
        Get
            Return _CodEquipeTerceirizada
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _CodEquipeTerceirizada = Value
        End Set
    End Property

    Protected Friend _CodTerceirizada As System.Nullable(Of Integer)
    Public Property CodTerceirizada() As System.Nullable(Of Integer)
        Get
            Return _CodTerceirizada
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _CodTerceirizada = Value
        End Set
    End Property

    ''' <summary>
    ''' Cached terceirizada for _CodTerceirizada; ZeraObjeto and Carrega reset it.
    ''' </summary>
    Protected Friend _refCodTerceirizada As EVTADOR.BOTerceirizada
    Public ReadOnly Property Terceirizada() As EVTADOR.BOTerceirizada
        Get
            ' Same reload rules as Equipe: a missing cache, a missing key on either side, or
            ' mismatched keys forces a reload. A missing _CodTerceirizada returns a new empty
            ' object.
            Dim reload As Boolean = False
            If _refCodTerceirizada Is Nothing Then
                _refCodTerceirizada = New EVTADOR.BOTerceirizada
                reload = True
            End If
            If Not reload And Not _CodTerceirizada.HasValue Then
                reload = True
            End If
            If Not reload And Not _refCodTerceirizada.CodTerceirizada.HasValue Then
                reload = True
            End If
            If Not reload AndAlso _refCodTerceirizada.CodTerceirizada.Value <> _CodTerceirizada.Value Then
                reload = True
            End If
            If reload Then
                If Not _CodTerceirizada.HasValue Then
                    _refCodTerceirizada = New EVTADOR.BOTerceirizada
                Else
                    _refCodTerceirizada.Carrega(_CodTerceirizada.Value)
                End If
            End If
            Return _refCodTerceirizada
        End Get
    End Property

    ''' <summary>
    ''' Clears all three keys and both cached objects.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodEquipe = Nothing
        _refCodEquipe = Nothing
        _CodEquipeTerceirizada = Nothing
        _CodTerceirizada = Nothing
        _refCodTerceirizada = Nothing
    End Sub

    ''' <summary>
    ''' Both caches are dropped after loading so the next property read loads the objects that match
    ''' the new keys.
    ''' </summary>
    Public Function Carrega(ByVal CodEquipeTerceirizada As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim retorno As Boolean = DBEquipeTerceirizada.Carrega(Me, CodEquipeTerceirizada, Trans)
        _refCodEquipe = Nothing
        _refCodTerceirizada = Nothing
        Return retorno
    End Function

    Public Shared Function CarregaArray(ByVal Filtro As FiltroEquipeTerceirizada, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOEquipeTerceirizada()
        Return DBEquipeTerceirizada.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' Loads by CodEquipe alone, with UseDB choosing the database. The cached Equipe and
    ''' Terceirizada are not cleared here, so the getters' key comparison decides whether they
    ''' reload.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodEquipe As System.Nullable(Of Integer), Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Boolean
        Return DBEquipeTerceirizada.CarregaAK1(Me, CodEquipe, Trans, UseDB)
    End Function

    ''' <summary>
    ''' Same as CarregaListaAK1Excecao with Nothing as the exception list.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroEquipeTerceirizada, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        DBEquipeTerceirizada.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
    End Sub

    ''' <summary>
    ''' oList is filled by the data layer; oExceptionList, nMaxReg, Trans and UseDB are passed
    ''' through unchanged.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroEquipeTerceirizada, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        DBEquipeTerceirizada.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, UseDB)
    End Sub

    ''' <summary>
    ''' Dentro and the filter are forwarded as given, and DBEquipeTerceirizada decides what they do.
    ''' </summary>
    Public Shared Sub CarregaListaFKCodEquipe(ByVal oList As Object, ByVal CodEquipe As System.Nullable(Of Integer), ByVal Dentro As Boolean, ByVal Filtro As FiltroEquipeTerceirizada, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBEquipeTerceirizada.CarregaListaFKCodEquipe(oList, CodEquipe, Dentro, Filtro, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaFKCodTerceirizada(ByVal oList As Object, ByVal CodTerceirizada As System.Nullable(Of Integer), ByVal Dentro As Boolean, ByVal Filtro As FiltroEquipeTerceirizada, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBEquipeTerceirizada.CarregaListaFKCodTerceirizada(oList, CodTerceirizada, Dentro, Filtro, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' Forwards the list and CodTerceirizada with no transaction argument.
    ''' </summary>
    Public Shared Sub SalvaListaCodTerceirizada(ByVal oList As Object, ByVal CodTerceirizada As System.Nullable(Of Integer))
        DBEquipeTerceirizada.SalvaListaCodTerceirizada(oList, CodTerceirizada)
    End Sub

    ''' <summary>
    ''' Both foreign keys are required, with CodEquipe checked first. The message is the
    ''' WCampoObrigatorioNaoPreenchido text from ML.Valor, passed through String.Format with the
    ''' column label of the missing key.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Not _CodEquipe.HasValue Then
            Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEquipesTerceirizadasColCOD_EQUIPE")))
        End If
        If Not _CodTerceirizada.HasValue Then
            Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEquipesTerceirizadasColCOD_TERCEIRIZADA")))
        End If
        DBEquipeTerceirizada.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' An unsaved row has no CodEquipeTerceirizada and cannot be removed; the message inserts the
    ''' lowercased table label into the WEstaTabAindaNaoFoiSalvaRemovida text.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Not _CodEquipeTerceirizada.HasValue Then
            Throw New System.ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabEQUIPES_TERCEIRIZADASSingular").ToLower))
        End If
        DBEquipeTerceirizada.Remove(Me, Trans)
    End Sub

    ''' <summary>
    ''' Throws at the first rule that fails, in this order: a non-blank GPSId, a selection event, an
    ''' urgency event, then a current event that BOEventos.EhEventoDeMissao classes as a mission. If
    ''' the team cannot be loaded, no rule runs and the method returns normally.
    ''' </summary>
    Public Shared Sub PodeIncluirEquipe(CodEquipe As Integer, Optional Trans As Object = Nothing)
        Dim oEquipe As New BOEquipe
        If oEquipe.Carrega(CodEquipe, Trans) Then
            If Not String.IsNullOrWhiteSpace(oEquipe.GPSId) Then
                Throw New ApplicationException("Equipes terceirizadas não podem ter o SAPH Móvel configurado!")
            End If
            If oEquipe.CodEventoSelecao.HasValue Then
                Throw New ApplicationException("Equipes terceirizadas não podem estar selecionadas! Por favor garanta que a equipe esteja disponível antes de associar com a terceirizada!")
            End If
            If oEquipe.CodEventoUrgencia.HasValue Then
                Throw New ApplicationException("Equipes terceirizadas não podem estar em um momento de urgência! Por favor garanta que a equipe esteja disponível antes de associar com a terceirizada!")
            End If
            ' The mission test needs the event record itself, so it is loaded within the same
            ' Trans; if it fails to load, the rule is skipped.
            If oEquipe.CodEvento.HasValue Then
                Dim oEvento As New BOEvento
                If oEvento.Carrega(oEquipe.CodEvento, Trans) Then
                    If BOEventos.EhEventoDeMissao(oEvento.Evento) Then
                        Throw New ApplicationException("Equipes terceirizadas não podem estar em missão! Por favor garanta que a equipe esteja disponível antes de associar com a terceirizada!")
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Follows PodeIncluirEquipe, but the selection and urgency checks share one message, which the
    ''' mission case reuses. A team that cannot be loaded passes.
    ''' </summary>
    Public Shared Sub PodeExcluirEquipe(CodEquipe As Integer, Optional Trans As Object = Nothing)
        Dim oEquipe As New BOEquipe
        If oEquipe.Carrega(CodEquipe, Trans) Then
            If Not String.IsNullOrWhiteSpace(oEquipe.GPSId) Then
                Throw New ApplicationException("Equipes terceirizadas não podem ter o SAPH Móvel configurado!")
            End If
            ' Or evaluates both sides; either event key being set blocks the release.
            If oEquipe.CodEventoSelecao.HasValue Or oEquipe.CodEventoUrgencia.HasValue Then
                Throw New ApplicationException("A equipe não pode ser liberada porque ou está selecionada ou em uma missão! Por favor garanta que a equipe esteja disponível antes de desvincular da terceirizada!")
            End If
            If oEquipe.CodEvento.HasValue Then
                Dim oEvento As New BOEvento
                If oEvento.Carrega(oEquipe.CodEvento, Trans) Then
                    If BOEventos.EhEventoDeMissao(oEvento.Evento) Then
                        Throw New ApplicationException("A equipe não pode ser liberada porque ou está selecionada ou em uma missão! Por favor garanta que a equipe esteja disponível antes de desvincular da terceirizada!")
                    End If
                End If
            End If
        End If
    End Sub

End Class
