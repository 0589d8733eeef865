' Business object for one row of the CHAMADOS_DISTANCIA table: it holds nullable column values and
' resolves six codes into related objects loaded on demand. It forwards loading, listing, saving
' and removal to DBChamadoDistancia. The code fields are the source of truth. Each related-object
' getter compares its cached object's key with the matching code field and reloads through that
' object's Carrega when they differ. _DefaultDB starts at Producao and is copied into every
' related object a getter creates or reloads. Salva and Remove check their required fields here
' before any database call.
Imports TeldeRex

Public Class BOChamadoDistancia

    'Declaração dos campos membro
    Protected Friend _DefaultDB As eDatabases
    Protected Friend _CodChamado As Integer?
    ''' <summary>
    ''' Cache for the Chamado getter. It counts as valid only while its own CodChamado equals
    ''' _CodChamado. Carrega and ZeraObjeto reset it to Nothing.
    ''' </summary>
    Protected Friend _refCodChamado As BOChamado
    Protected Friend _CodLocalOrigem As Integer?
    Protected Friend _refCodLocalOrigem As BOLocal
    Protected Friend _CodLocalDestino As Integer?
    Protected Friend _refCodLocalDestino As BOLocal
    ''' <summary>
    ''' The two hospital codes are optional: Salva accepts an instance with either or both empty.
    ''' </summary>
    Protected Friend _CodHospitalOrigem As Integer?
    Protected Friend _refCodHospitalOrigem As BOHospital
    Protected Friend _CodHospitalDestino As Integer?
    Protected Friend _refCodHospitalDestino As BOHospital
    Protected Friend _CodUsuario As Integer?
    Protected Friend _refCodUsuario As BOUsuario
    Protected Friend _Horario As Date?
    Protected Friend _HorarioInformacao As Date?
    ''' <summary>
    ''' Salva requires a value but checks only that one is present, not its range.
    ''' </summary>
    Protected Friend _Distancia As Integer?
    ''' <summary>
    ''' Remove will not run while this has no value.
    ''' </summary>
    Protected Friend _Tstamp As Integer?


    Public Sub New()
        ' New instances target Producao until CurrentDB is set. Related objects pick up the value
        ' only when a getter creates or reloads them.
        _DefaultDB = eDatabases.Producao
    End Sub

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            ' Related objects already cached with a matching code are not touched. They keep their
            ' earlier database until a getter has to create or reload them.
            _DefaultDB = Value
        End Set
    End Property


    Public Property CodChamado() As Integer?
        Get
            Return _CodChamado
        End Get
        Set(ByVal Value As Integer?)
            _CodChamado = Value
        End Set
    End Property

    Public ReadOnly Property Chamado() As BOChamado
        Get
            ' A reload is needed when nothing is cached yet, when either side's code is empty, or
            ' when the cached CodChamado differs. Example: with _CodChamado = 5 and a cached
            ' object holding 3, the comparison sets bCarrega and Carrega(5) runs. If the cache
            ' already holds 5, the same object comes back with no query.
            Dim bCarrega As Boolean = False
            If _refCodChamado Is Nothing Then
                _refCodChamado = New BOChamado()
                _refCodChamado.CurrentDB = Me._DefaultDB
                bCarrega = True
            End If
            ' The empty-code tests come before the comparison, so .Value is read only when both
            ' sides hold a value. Reading Value of an empty Integer? throws
            ' InvalidOperationException.
            If Not bCarrega And Not _CodChamado.HasValue Then bCarrega = True
            If Not bCarrega And Not _refCodChamado.CodChamado.HasValue Then bCarrega = True
            If Not bCarrega Then
                If _refCodChamado.CodChamado.Value <> _CodChamado.Value Then bCarrega = True
            End If
            If bCarrega Then
                ' With no code there is nothing to load, so a fresh empty BOChamado is returned.
                ' An empty code always sets bCarrega, so each read in this state yields a new
                ' instance.
                If Not _CodChamado.HasValue Then
                    _refCodChamado = New BOChamado()
                    _refCodChamado.CurrentDB = _DefaultDB
                Else
                    ' CurrentDB is reapplied before loading so a reused cached instance also
                    ' targets this object's current database. The result of Carrega is discarded,
                    ' and the object is returned whatever it reports.
                    _refCodChamado.CurrentDB = _DefaultDB
                    _refCodChamado.Carrega(_CodChamado.Value, Nothing, Nothing)
                End If
            End If
            Return _refCodChamado
        End Get
    End Property

    Public Property CodLocalOrigem() As Integer?
        Get
            Return _CodLocalOrigem
        End Get
        Set(ByVal Value As Integer?)
            _CodLocalOrigem = Value
        End Set
    End Property

    Public ReadOnly Property LocalOrigem() As BOLocal
        Get
            ' Same resolve-or-reload rule as Chamado, keyed on _CodLocalOrigem against the cached
            ' BOLocal's CodLocal.
            Dim bCarrega As Boolean = False
            If _refCodLocalOrigem Is Nothing Then
                _refCodLocalOrigem = New BOLocal()
                _refCodLocalOrigem.CurrentDB = Me._DefaultDB
                bCarrega = True
            End If
            If Not bCarrega And Not _CodLocalOrigem.HasValue Then bCarrega = True
            If Not bCarrega And Not _refCodLocalOrigem.CodLocal.HasValue Then bCarrega = True
            If Not bCarrega Then
                If _refCodLocalOrigem.CodLocal.Value <> _CodLocalOrigem.Value Then bCarrega = True
            End If
            If bCarrega Then
                If Not _CodLocalOrigem.HasValue Then
                    _refCodLocalOrigem = New BOLocal()
                    _refCodLocalOrigem.CurrentDB = _DefaultDB
                Else
                    _refCodLocalOrigem.CurrentDB = _DefaultDB
                    _refCodLocalOrigem.Carrega(_CodLocalOrigem.Value, Nothing, Nothing)
                End If
            End If
            Return _refCodLocalOrigem
        End Get
    End Property

    Public Property CodLocalDestino() As Integer?
        Get
            Return _CodLocalDestino
        End Get
        Set(ByVal Value As Integer?)
            _CodLocalDestino = Value
        End Set
    End Property

    Public ReadOnly Property LocalDestino() As BOLocal
        Get
            ' Same rule as LocalOrigem, but with its own cache field. Origin and destination
            ' therefore never share a BOLocal instance, even when both codes are equal.
            Dim bCarrega As Boolean = False
            If _refCodLocalDestino Is Nothing Then
                _refCodLocalDestino = New BOLocal()
                _refCodLocalDestino.CurrentDB = Me._DefaultDB
                bCarrega = True
            End If
            If Not bCarrega And Not _CodLocalDestino.HasValue Then bCarrega = True
            If Not bCarrega And Not _refCodLocalDestino.CodLocal.HasValue Then bCarrega = True
            If Not bCarrega Then
                If _refCodLocalDestino.CodLocal.Value <> _CodLocalDestino.Value Then bCarrega = True
            End If
            If bCarrega Then
                If Not _CodLocalDestino.HasValue Then
                    _refCodLocalDestino = New BOLocal()
                    _refCodLocalDestino.CurrentDB = _DefaultDB
                Else
                    _refCodLocalDestino.CurrentDB = _DefaultDB
                    _refCodLocalDestino.Carrega(_CodLocalDestino.Value, Nothing, Nothing)
                End If
            End If
            Return _refCodLocalDestino
        End Get
    End Property

    Public Property CodHospitalOrigem() As Integer?
        Get
            Return _CodHospitalOrigem
        End Get
        Set(ByVal Value As Integer?)
            _CodHospitalOrigem = Value
        End Set
    End Property

    Public ReadOnly Property HospitalOrigem() As BOHospital
        Get
            ' Same rule, keyed on CodHospital. BOHospital.Carrega is called with two arguments
            ' here, where BOChamado and BOLocal get three.
            Dim bCarrega As Boolean = False
            If _refCodHospitalOrigem Is Nothing Then
                _refCodHospitalOrigem = New BOHospital()
                _refCodHospitalOrigem.CurrentDB = Me._DefaultDB
                bCarrega = True
            End If
            If Not bCarrega And Not _CodHospitalOrigem.HasValue Then bCarrega = True
            If Not bCarrega And Not _refCodHospitalOrigem.CodHospital.HasValue Then bCarrega = True
            If Not bCarrega Then
                If _refCodHospitalOrigem.CodHospital.Value <> _CodHospitalOrigem.Value Then bCarrega = True
            End If
            If bCarrega Then
                If Not _CodHospitalOrigem.HasValue Then
                    _refCodHospitalOrigem = New BOHospital()
                    _refCodHospitalOrigem.CurrentDB = _DefaultDB
                Else
                    _refCodHospitalOrigem.CurrentDB = _DefaultDB
                    _refCodHospitalOrigem.Carrega(_CodHospitalOrigem.Value, Nothing)
                End If
            End If
            Return _refCodHospitalOrigem
        End Get
    End Property

    Public Property CodHospitalDestino() As Integer?
        Get
            Return _CodHospitalDestino
        End Get
        Set(ByVal Value As Integer?)
            _CodHospitalDestino = Value
        End Set
    End Property

    Public ReadOnly Property HospitalDestino() As BOHospital
        Get
            ' Separate cache from HospitalOrigem, resolved the same way from _CodHospitalDestino.
            Dim bCarrega As Boolean = False
            If _refCodHospitalDestino Is Nothing Then
                _refCodHospitalDestino = New BOHospital()
                _refCodHospitalDestino.CurrentDB = Me._DefaultDB
                bCarrega = True
            End If
            If Not bCarrega And Not _CodHospitalDestino.HasValue Then bCarrega = True
            If Not bCarrega And Not _refCodHospitalDestino.CodHospital.HasValue Then bCarrega = True
            If Not bCarrega Then
                If _refCodHospitalDestino.CodHospital.Value <> _CodHospitalDestino.Value Then bCarrega = True
            End If
            If bCarrega Then
                If Not _CodHospitalDestino.HasValue Then
                    _refCodHospitalDestino = New BOHospital()
                    _refCodHospitalDestino.CurrentDB = _DefaultDB
                Else
                    _refCodHospitalDestino.CurrentDB = _DefaultDB
                    _refCodHospitalDestino.Carrega(_CodHospitalDestino.Value, Nothing)
                End If
            End If
            Return _refCodHospitalDestino
        End Get
    End Property

    Public Property CodUsuario() As Integer?
        Get
            Return _CodUsuario
        End Get
        Set(ByVal Value As Integer?)
            _CodUsuario = Value
        End Set
    End Property

    Public ReadOnly Property Usuario() As BOUsuario
        Get
            ' Same rule, keyed on CodUsuario. Carrega on this class drops this cache, so the first
            ' read after a load always builds a new BOUsuario.
            Dim bCarrega As Boolean = False
            If _refCodUsuario Is Nothing Then
                _refCodUsuario = New BOUsuario()
                _refCodUsuario.CurrentDB = Me._DefaultDB
                bCarrega = True
            End If
            If Not bCarrega And Not _CodUsuario.HasValue Then bCarrega = True
            If Not bCarrega And Not _refCodUsuario.CodUsuario.HasValue Then bCarrega = True
            If Not bCarrega Then
                If _refCodUsuario.CodUsuario.Value <> _CodUsuario.Value Then bCarrega = True
            End If
            If bCarrega Then
                If Not _CodUsuario.HasValue Then
                    _refCodUsuario = New BOUsuario()
                    _refCodUsuario.CurrentDB = _DefaultDB
                Else
                    _refCodUsuario.CurrentDB = _DefaultDB
                    _refCodUsuario.Carrega(_CodUsuario.Value, Nothing)
                End If
            End If
            Return _refCodUsuario
        End Get
    End Property

    Public Property Horario() As Date?
        Get
            Return _Horario
        End Get
        Set(ByVal Value As Date?)
            _Horario = Value
        End Set
    End Property

    Public Property HorarioInformacao() As Date?
        Get
            Return _HorarioInformacao
        End Get
        Set(ByVal Value As Date?)
            _HorarioInformacao = Value
        End Set
    End Property

    Public Property Distancia() As Integer?
        Get
            Return _Distancia
        End Get
        Set(ByVal Value As Integer?)
            _Distancia = Value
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

    ''' <summary>
    ''' Clears every column value and every cached related object, which matches a freshly
    ''' constructed instance except that _DefaultDB is kept. It is Protected, so only this class or
    ''' a derived one can call it.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodChamado = Nothing
        _refCodChamado = Nothing
        _CodLocalOrigem = Nothing
        _refCodLocalOrigem = Nothing
        _CodLocalDestino = Nothing
        _refCodLocalDestino = Nothing
        _CodHospitalOrigem = Nothing
        _refCodHospitalOrigem = Nothing
        _CodHospitalDestino = Nothing
        _refCodHospitalDestino = Nothing
        _CodUsuario = Nothing
        _refCodUsuario = Nothing
        _Horario = Nothing
        _HorarioInformacao = Nothing
        _Distancia = Nothing
        _Tstamp = Nothing
    End Sub

    ' *****************************************************
    ' STORED PROCEDURE - Carrega
    '
    ' Descrição: Carrega Qualquer Coluna da tabela CHAMADOS_DISTANCIA
    ' *****************************************************
    Public Function Carrega(ByVal CodCt As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        ' DBChamadoDistancia.Carrega fills this instance for CodCt, and its Boolean result is
        ' returned unchanged.
        Dim RetCarrega As Boolean
        RetCarrega = DBChamadoDistancia.Carrega(Me, CodCt, Trans)
        ' Dropping these two caches makes Chamado and Usuario build fresh objects on the next
        ' read, even if the loaded codes equal the old ones. The local and hospital caches are
        ' kept and are revalidated only by code comparison.
        _refCodChamado = Nothing
        _refCodUsuario = Nothing
        Return RetCarrega
    End Function

    ' *****************************************************
    ' FUNCTION - TabelaExiste
    '
    ' Descrição: Retorna se a tabela existe no Banco de
    '			 Dados 
    ' *****************************************************
    Public Shared Function TabelaExiste(Optional ByVal database As eDatabases = eDatabases.Producao) As Boolean
        ' Shared, so it needs no instance. The database comes only from the argument, which
        ' defaults to Producao.
        Return DBChamadoDistancia.TabelaExiste(database)
    End Function

    ' *****************************************************
    ' Descrição: Carrega uma lista de objetos BOChamadoDistancia 
    '			 conforme o filtro
    ' *****************************************************
    Public Shared Function CarregaList(ByVal Filtro As FiltroChamadoDistancia, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As List(Of BOChamadoDistancia)
        ' Shared, so no instance's CurrentDB is involved. The database comes from UseDB, which
        ' defaults to Producao, and the other arguments are passed through unchanged.
        Return DBChamadoDistancia.CarregaList(Filtro, nMaxReg, Trans, UseDB)
    End Function

    ' *****************************************************
    ' STORED PROCEDURE - Salva
    '
    ' Descrição: Inclui ou Atualiza o objeto BOChamadoDistancia
    '			 no banco de dados
    ' *****************************************************
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' The checks run in this order and stop at the first missing value. An object lacking both
        ' CodChamado and Distancia therefore reports CodChamado. Only presence is tested, so a
        ' Distancia of 0 or below passes, and the hospital codes and Tstamp are not required.
        If Not _CodChamado.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmChamadosDistanciasColCOD_CHAMADO")))
        If Not _CodLocalOrigem.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmChamadosDistanciasColCOD_LOCAL_ORIGEM")))
        If Not _CodLocalDestino.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmChamadosDistanciasColCOD_LOCAL_DESTINO")))
        If Not _CodUsuario.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmChamadosDistanciasColCOD_USUARIO")))
        If Not _Horario.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmChamadosDistanciasColHORARIO")))
        If Not _HorarioInformacao.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmChamadosDistanciasColHORARIO_INFORMACAO")))
        If Not _Distancia.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmChamadosDistanciasColDISTANCIA")))
        ' Reached only when all seven required values are present. Trans is passed on as given.
        DBChamadoDistancia.Salva(Me, Trans)
    End Sub

    ' *****************************************************
    ' STORED PROCEDURE - Remove
    '
    ' Descrição: Remove o objeto BOChamadoDistancia
    '			 no banco de dados
    ' *****************************************************
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Tstamp is the only precondition. An instance with an empty Tstamp cannot be removed,
        ' even with all its codes filled in.
        If Not _Tstamp.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabCHAMADOS_DISTANCIASingular").ToLower()))
        DBChamadoDistancia.Remove(Me, Trans)
    End Sub

End Class
