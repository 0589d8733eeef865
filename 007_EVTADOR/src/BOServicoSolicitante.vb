''' <summary>
''' Models a link between a support service and a requester, identified by its own key CodSs, and
''' delegates loading, list filling, saving and removal to DBServicoSolicitante with a BOOpcoes
''' argument. The service and the requester are cached as related objects and rebuilt lazily from
''' _CodServico and _CodSolicitante, both using the same key-comparison rule. Carrega clears both
''' caches after a load. Salva requires both foreign keys, while Remove requires only CodSs.
''' </summary>
Public Class BOServicoSolicitante

#Region "Campos mapeados no banco"
    ''' <summary>
    ''' Database target, copied to the BOServicoApoio and BOSolicitante objects that ServicoApoio
    ''' and Solicitante create or reload, so related records come from the same database.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Protected Friend _CodServico As Integer?
    ''' <summary>
    ''' Cached object for the service key; it is reused only while its CodServico equals
    ''' _CodServico, and ZeraObjeto and Carrega reset it to Nothing.
    ''' </summary>
    Protected Friend _refCodServico As BOServicoApoio
    Protected Friend _CodSolicitante As Integer?
    ''' <summary>
    ''' Cached object for the requester key, under the same reuse and reset rules as the service
    ''' cache.
    ''' </summary>
    Protected Friend _refCodSolicitante As BOSolicitante
    Protected Friend _CodSs As Integer?
#End Region
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property
    Public Property CodServico() As Integer?
        Get
            Return _CodServico
        End Get
        Set(ByVal Value As Integer?)
            _CodServico = Value
        End Set
    End Property
    Public ReadOnly Property ServicoApoio() As BOServicoApoio
        Get
            ' Reloads when there is no cached object, when either key is empty, or when the keys
            ' differ. For example, a cached service 4 with _CodServico 9 calls Carrega(9) on the
            ' cached instance. With no _CodServico, an empty BOServicoApoio is returned rather
            ' than Nothing.
            Dim DescarregaChave As Boolean = False
            If _refCodServico Is Nothing Then
                _refCodServico = New BOServicoApoio
                _refCodServico.CurrentDB = _DefaultDB
                DescarregaChave = True
            End If
            If Not DescarregaChave And (Not _CodServico.HasValue) Then DescarregaChave = True
            If Not DescarregaChave And (Not _refCodServico.CodServico.HasValue) Then DescarregaChave = True
            If Not DescarregaChave Then
                If _refCodServico.CodServico.Value <> _CodServico.Value Then DescarregaChave = True
            End If
            If DescarregaChave Then
                If Not _CodServico.HasValue Then
                    _refCodServico = New BOServicoApoio
                    _refCodServico.CurrentDB = _DefaultDB
                Else
                    _refCodServico.CurrentDB = _DefaultDB
                    ' Called without a transaction argument, so Carrega receives Trans as Nothing
                    ' for this load.
                    _refCodServico.Carrega(_CodServico.Value)
                End If
            End If
            Return _refCodServico
        End Get
    End Property
    Public Property CodSolicitante() As Integer?
        Get
            Return _CodSolicitante
        End Get
        Set(ByVal Value As Integer?)
            _CodSolicitante = Value
        End Set
    End Property
    Public ReadOnly Property Solicitante() As BOSolicitante
        Get
            ' Uses the same reload rule as ServicoApoio, keyed on CodSolicitante; an unset key
            ' yields an empty BOSolicitante instead of a database read.
            Dim DescarregaChave As Boolean = False
            If _refCodSolicitante Is Nothing Then
                _refCodSolicitante = New BOSolicitante
                _refCodSolicitante.CurrentDB = _DefaultDB
                DescarregaChave = True
            End If
            If Not DescarregaChave And (Not _CodSolicitante.HasValue) Then DescarregaChave = True
            If Not DescarregaChave And (Not _refCodSolicitante.CodSolicitante.HasValue) Then DescarregaChave = True
            If Not DescarregaChave Then
                If _refCodSolicitante.CodSolicitante.Value <> _CodSolicitante.Value Then DescarregaChave = True
            End If
            If DescarregaChave Then
                If Not _CodSolicitante.HasValue Then
                    _refCodSolicitante = New BOSolicitante
                    _refCodSolicitante.CurrentDB = _DefaultDB
                Else
                    _refCodSolicitante.CurrentDB = _DefaultDB
                    _refCodSolicitante.Carrega(_CodSolicitante.Value, Nothing)
                End If
            End If
            Return _refCodSolicitante
        End Get
    End Property
    Public Property CodSs() As Integer?
        Get
            Return _CodSs
        End Get
        Set(ByVal Value As Integer?)
            _CodSs = Value
        End Set
    End Property
#Region "Zera"
    ''' <summary>
    ''' Clears both foreign keys, the link key and both cached related objects, so the next property
    ''' read starts from an empty state.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodServico = Nothing
        _refCodServico = Nothing
        _CodSolicitante = Nothing
        _refCodSolicitante = Nothing
        _CodSs = Nothing
    End Sub
    Public Function Carrega(ByVal CodSs As Integer, _
                            ByVal Opcoes As BOOpcoes) As Boolean
        ' Both cached objects are dropped after the load because their keys may have changed; the
        ' next ServicoApoio or Solicitante read reloads them.
        Dim Retorno As Boolean = DBServicoSolicitante.Carrega(Me, CodSs, Opcoes)
        _refCodServico = Nothing
        _refCodSolicitante = Nothing
        Return Retorno
    End Function
#End Region

#Region "AK1"
    Public Function CarregaAK1(ByVal CodServico As Integer?, _
                               ByVal CodSolicitante As Integer?, _
                               ByVal Opcoes As BOOpcoes) As Boolean
        Return CBool(DBServicoSolicitante.CarregaAK1(Me, CodServico, CodSolicitante, Opcoes))
    End Function
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, _
                                      ByVal Filtro As FiltroServicoSolicitante, _
                                      ByVal Opcoes As BOOpcoes, _
                                      Optional ByVal MaxReg As Integer = 0)
        ' Delegates to the exception-list variant, passing Nothing as the exception list.
        DBServicoSolicitante.CarregaListaAK1Excecao(oList, Filtro, Nothing, Opcoes, MaxReg)
    End Sub
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
                                      ByVal Filtro As FiltroServicoSolicitante, _
                                      ByVal oExceptionList As Object, _
                                      ByVal Opcoes As BOOpcoes, _
                                      Optional ByVal MaxReg As Integer = 0)
        DBServicoSolicitante.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, Opcoes, MaxReg)
    End Sub
#End Region

#Region "FK Pai"
    ''' <summary>
    ''' Fills oList with links for the given service code, passing Dentro, the filter, the options
    ''' and the row limit straight to the data layer.
    ''' </summary>
    Public Shared Sub CarregaListaFKCodServico(ByVal oList As Object, _
                                        ByVal CodServico As Integer?, _
                                        ByVal Dentro As Boolean, _
                                        ByVal Filtro As FiltroServicoSolicitante, _
                                        ByVal Opcoes As BOOpcoes, _
                                        Optional ByVal MaxReg As Integer = 0)
        DBServicoSolicitante.CarregaListaFKCodServico(oList, CodServico, Dentro, Filtro, Opcoes, MaxReg)
    End Sub
#End Region

#Region "FK Pai"
    ''' <summary>
    ''' Works like CarregaListaFKCodServico, but keyed on the requester code.
    ''' </summary>
    Public Shared Sub CarregaListaFKCodSolicitante(ByVal oList As Object, _
                                        ByVal CodSolicitante As Integer?, _
                                        ByVal Dentro As Boolean, _
                                        ByVal Filtro As FiltroServicoSolicitante, _
                                        ByVal Opcoes As BOOpcoes, _
                                        Optional ByVal MaxReg As Integer = 0)
        DBServicoSolicitante.CarregaListaFKCodSolicitante(oList, CodSolicitante, Dentro, Filtro, Opcoes, MaxReg)
    End Sub
#End Region

#Region "Salva lista"
    ''' <summary>
    ''' Saves the links held in oList for the given service code through the data layer.
    ''' </summary>
    Public Shared Sub SalvaListaCodServico(ByVal oList As Object, ByVal CodServico As Integer?, ByVal Opcoes As BOOpcoes)
        DBServicoSolicitante.SalvaListaCodServico(oList, CodServico, Opcoes)
    End Sub
#End Region

#Region "Salva lista"
    ''' <summary>
    ''' Saves the links held in oList for the given requester code through the data layer.
    ''' </summary>
    Public Shared Sub SalvaListaCodSolicitante(ByVal oList As Object, ByVal CodSolicitante As Integer?, ByVal Opcoes As BOOpcoes)
        DBServicoSolicitante.SalvaListaCodSolicitante(oList, CodSolicitante, Opcoes)
    End Sub
#End Region

#Region "Rotinas gerais"
    Public Sub Salva(ByVal Opcoes As BOOpcoes)
        ' Both foreign keys must be set before saving. The service code is checked first, so when
        ' both are missing the service message is the one raised.
        If _CodServico Is Nothing Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmServicosSolicitantesColCOD_SERVICO")))
        End If

        If _CodSolicitante Is Nothing Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmServicosSolicitantesColCOD_SOLICITANTE")))
        End If

        DBServicoSolicitante.Salva(Me, Opcoes)
    End Sub
    Public Overloads Sub Remove(ByVal Opcoes As BOOpcoes)
        ' Only the link key is required here; unlike removal in BOServicoApoio, there is no
        ' timestamp check.
        If Not _CodSs.HasValue Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), TeldeRex.ML.Valor("TabSERVICOS_SOLICITANTESSingular").ToLower))
        DBServicoSolicitante.Remove(Me, Opcoes)
    End Sub
#End Region

End Class
