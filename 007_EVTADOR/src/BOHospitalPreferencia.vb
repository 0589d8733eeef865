''' <summary>
''' Represents one hospital preference row: a hospital with an order position, qualified by optional
''' region, specialty, city, aid type, singular and origin-hospital codes. It is persisted through
''' the shared DBHospitalPreferencia layer with a BOOpcoes argument. Each code field has a read-only
''' companion property that lazily loads the related business object, caches it, and reloads it
''' whenever the cached object's key no longer matches the code. After a successful load, Carrega
''' and CarregaArray store a snapshot made by Clona in _Clone. Salva requires hospital and order,
''' and Remove requires the key and Tstamp.
''' </summary>
Public Class BOHospitalPreferencia
    ''' <summary>
    ''' Database selector behind CurrentDB. It has no initializer here, and Clona does not copy it.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases
    ''' <summary>
    ''' Snapshot produced by Clona after a successful load; it carries the codes as loaded but none
    ''' of the cached related objects.
    ''' </summary>
    Protected Friend _Clone As BOHospitalPreferencia
    Protected Friend _CodHospitalPreferencia As Integer?
    Protected Friend _CodRegiao As Integer?
    ''' <summary>
    ''' Cache behind the Regiao property, reused only while its own CodRegiao equals _CodRegiao; the
    ''' other _ref fields follow the same rule for their codes.
    ''' </summary>
    Protected Friend _refCodRegiao As BORegiao
    Protected Friend _CodEspecialidade As Integer?
    Protected Friend _refCodEspecialidade As BOEspecialidade
    Protected Friend _CodHospital As Integer?
    Protected Friend _refCodHospital As BOHospital
    Protected Friend _Ordem As Integer?
    Protected Friend _Tstamp As Integer?
    Protected Friend _CodCidade As Integer?
    Protected Friend _refCodCidade As BOCidade
    Protected Friend _TipoHospital As Integer?
    Protected Friend _CodTipoSocorro As Integer?
    Protected Friend _refCodTipoSocorro As BOTipoSocorro
    Protected Friend _CodSingular As Integer?
    Protected Friend _refCodSingular As BOSingular
    ''' <summary>
    ''' Limited to 50 characters by the setter, which truncates longer text.
    ''' </summary>
    Protected Friend _EquipamentoHospital As String
    Protected Friend _CodHospitalOrigem As Integer?
    Protected Friend _refCodHospitalOrigem As BOHospital
    Public Property CurrentDB As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    Public Property CodRegiao As Integer?
        Get
            Return _CodRegiao
        End Get
        Set(ByVal value As Integer?)
            _CodRegiao = value
        End Set
    End Property
    ''' <summary>
    ''' The cached region is returned untouched only when it exists, both codes have values, and the
    ''' codes are equal; in every other case it is rebuilt. For example, with _CodRegiao = 7 and a
    ''' cached region whose CodRegiao is 3, it reloads through Carrega(7). With _CodRegiao =
    ''' Nothing, a fresh empty BORegiao is returned on each read and the database is not queried.
    ''' </summary>
    Public ReadOnly Property Regiao() As BORegiao
        Get
            Dim bCarrega As Boolean = False

            ' The first read creates the instance so the key comparisons below always have an
            ' object, and the flag forces a load.
            If _refCodRegiao Is Nothing Then
                _refCodRegiao = New BORegiao
                bCarrega = True
            End If

            If Not bCarrega And Not _CodRegiao.HasValue Then
                bCarrega = True
            End If

            ' A cached object without a key of its own counts as stale.
            If Not bCarrega And Not _refCodRegiao.CodRegiao.HasValue Then
                bCarrega = True
            End If

            If Not bCarrega Then
                ' Both sides hold values at this point, so .Value cannot throw. A mismatch means
                ' CodRegiao was changed after the last load.
                If _refCodRegiao.CodRegiao.Value <> _CodRegiao.Value Then
                    bCarrega = True
                End If
            End If

            If bCarrega Then
                ' With no code there is nothing to load, so an empty object replaces the cache.
                ' With a code, the existing instance is refilled in place, so a caller still
                ' holding the old reference sees the new data.
                If Not _CodRegiao.HasValue Then
                    _refCodRegiao = New BORegiao
                Else
                    _refCodRegiao.Carrega(_CodRegiao, Nothing)
                End If
            End If

            Return _refCodRegiao
        End Get
    End Property

    Public Property CodHospitalPreferencia As Integer?
        Get
            Return _CodHospitalPreferencia
        End Get
        Set(ByVal value As Integer?)
            _CodHospitalPreferencia = value
        End Set
    End Property

    Public Property CodEspecialidade As Integer?
        Get
            Return _CodEspecialidade
        End Get
        Set(ByVal value As Integer?)
            _CodEspecialidade = value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy-load rule as Regiao, comparing _CodEspecialidade with the cached object's
    ''' CodEspecialidade.
    ''' </summary>
    Public ReadOnly Property Especialidade() As BOEspecialidade
        Get
            Dim bCarrega As Boolean = False

            If _refCodEspecialidade Is Nothing Then
                _refCodEspecialidade = New BOEspecialidade
                bCarrega = True
            End If

            If Not bCarrega And Not _CodEspecialidade.HasValue Then
                bCarrega = True
            End If

            If Not bCarrega And Not _refCodEspecialidade.CodEspecialidade.HasValue Then
                bCarrega = True
            End If

            If Not bCarrega Then
                If _refCodEspecialidade.CodEspecialidade.Value <> _CodEspecialidade.Value Then
                    bCarrega = True
                End If
            End If

            If bCarrega Then
                If Not _CodEspecialidade.HasValue Then
                    _refCodEspecialidade = New BOEspecialidade
                Else
                    _refCodEspecialidade.Carrega(_CodEspecialidade, Nothing)
                End If
            End If

            Return _refCodEspecialidade
        End Get
    End Property

    Public Property CodHospital As Integer?
        Get
            Return _CodHospital
        End Get
        Set(ByVal value As Integer?)
            _CodHospital = value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy-load rule, comparing _CodHospital with the cached BOHospital's CodHospital.
    ''' </summary>
    Public ReadOnly Property Hospital() As BOHospital
        Get
            Dim bCarrega As Boolean = False

            If _refCodHospital Is Nothing Then
                _refCodHospital = New BOHospital
                bCarrega = True
            End If

            If Not bCarrega And Not _CodHospital.HasValue Then
                bCarrega = True
            End If

            If Not bCarrega And Not _refCodHospital.CodHospital.HasValue Then
                bCarrega = True
            End If

            If Not bCarrega Then
                If _refCodHospital.CodHospital.Value <> _CodHospital.Value Then
                    bCarrega = True
                End If
            End If

            If bCarrega Then
                If Not _CodHospital.HasValue Then
                    _refCodHospital = New BOHospital
                Else
                    _refCodHospital.Carrega(_CodHospital, Nothing)
                End If
            End If

            Return _refCodHospital
        End Get
    End Property

    Public Property Ordem As Integer?
        Get
            Return _Ordem
        End Get
        Set(ByVal value As Integer?)
            _Ordem = value
        End Set
    End Property

    Public Property Tstamp As Integer?
        Get
            Return _Tstamp
        End Get
        Set(ByVal value As Integer?)
            _Tstamp = value
        End Set
    End Property

    Public Property TipoHospital As Integer?
        Get
            Return _TipoHospital
        End Get
        Set(value As Integer?)
            _TipoHospital = value
        End Set
    End Property

    Public Property CodCidade As Integer?
        Get
            Return _CodCidade
        End Get
        Set(value As Integer?)
            _CodCidade = value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy-load rule, comparing _CodCidade with the cached BOCidade's CodCidade.
    ''' </summary>
    Public ReadOnly Property Cidade() As BOCidade
        Get
            Dim bCarrega As Boolean = False

            If _refCodCidade Is Nothing Then
                _refCodCidade = New BOCidade
                bCarrega = True
            End If

            If Not bCarrega And Not _CodCidade.HasValue Then
                bCarrega = True
            End If

            If Not bCarrega And Not _refCodCidade.CodCidade.HasValue Then
                bCarrega = True
            End If

            If Not bCarrega Then
                If _refCodCidade.CodCidade.Value <> _CodCidade.Value Then
                    bCarrega = True
                End If
            End If

            If bCarrega Then
                If Not _CodCidade.HasValue Then
                    _refCodCidade = New BOCidade
                Else
                    _refCodCidade.Carrega(_CodCidade, Nothing)
                End If
            End If

            Return _refCodCidade
        End Get
    End Property
    Public Property CodSingular As Integer?
        Get
            Return _CodSingular
        End Get
        Set(ByVal value As Integer?)
            _CodSingular = value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy-load rule, comparing _CodSingular with the cached BOSingular's CodSingular.
    ''' </summary>
    Public ReadOnly Property Singular() As BOSingular
        Get
            Dim bCarrega As Boolean = False

            If _refCodSingular Is Nothing Then
                _refCodSingular = New BOSingular
                bCarrega = True
            End If

            If Not bCarrega And Not _CodSingular.HasValue Then
                bCarrega = True
            End If

            If Not bCarrega And Not _refCodSingular.CodSingular.HasValue Then
                bCarrega = True
            End If

            If Not bCarrega Then
                If _refCodSingular.CodSingular.Value <> _CodSingular.Value Then
                    bCarrega = True
                End If
            End If

            If bCarrega Then
                If Not _CodSingular.HasValue Then
                    _refCodSingular = New BOSingular
                Else
                    _refCodSingular.Carrega(_CodSingular, Nothing)
                End If
            End If

            Return _refCodSingular
        End Get
    End Property
    Public Property CodTipoSocorro As Integer?
        Get
            Return _CodTipoSocorro
        End Get
        Set(ByVal value As Integer?)
            _CodTipoSocorro = value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy-load rule, except that the cached BOTipoSocorro exposes its key as CodTs, which is
    ''' compared with _CodTipoSocorro.
    ''' </summary>
    Public ReadOnly Property TipoSocorro() As BOTipoSocorro
        Get
            Dim bCarrega As Boolean = False

            If _refCodTipoSocorro Is Nothing Then
                _refCodTipoSocorro = New BOTipoSocorro
                bCarrega = True
            End If

            If Not bCarrega And Not _CodTipoSocorro.HasValue Then
                bCarrega = True
            End If

            If Not bCarrega And Not _refCodTipoSocorro.CodTs.HasValue Then
                bCarrega = True
            End If

            If Not bCarrega Then
                If _refCodTipoSocorro.CodTs.Value <> _CodTipoSocorro.Value Then
                    bCarrega = True
                End If
            End If

            If bCarrega Then
                If Not _CodTipoSocorro.HasValue Then
                    _refCodTipoSocorro = New BOTipoSocorro
                Else
                    _refCodTipoSocorro.Carrega(_CodTipoSocorro, Nothing)
                End If
            End If

            Return _refCodTipoSocorro
        End Get
    End Property

    Public Property EquipamentoHospital As String
        Get
            Return _EquipamentoHospital
        End Get
        Set(value As String)
            ' Longer text is cut, not refused. A 60-character value keeps its first 50 characters,
            ' and formatting with "{0}" leaves that substring unchanged.
            If value.Length > 50 Then
                _EquipamentoHospital = String.Format("{0}", value.Substring(0, 50))

            Else
                _EquipamentoHospital = value
            End If

        End Set
    End Property

    Public Property CodHospitalOrigem As Integer?
        Get
            Return _CodHospitalOrigem
        End Get
        Set(ByVal value As Integer?)
            _CodHospitalOrigem = value
        End Set
    End Property

    ''' <summary>
    ''' Second hospital reference, with its own cache in _refCodHospitalOrigem. It compares
    ''' _CodHospitalOrigem with the cached object's CodHospital, so it never disturbs the Hospital
    ''' property's cache.
    ''' </summary>
    Public ReadOnly Property HospitalOrigem() As BOHospital
        Get
            Dim bCarrega As Boolean = False

            If _refCodHospitalOrigem Is Nothing Then
                _refCodHospitalOrigem = New BOHospital
                bCarrega = True
            End If

            If Not bCarrega And Not _CodHospitalOrigem.HasValue Then
                bCarrega = True
            End If

            If Not bCarrega And Not _refCodHospitalOrigem.CodHospital.HasValue Then
                bCarrega = True
            End If

            If Not bCarrega Then
                If _refCodHospitalOrigem.CodHospital.Value <> _CodHospitalOrigem.Value Then
                    bCarrega = True
                End If
            End If

            If bCarrega Then
                If Not _CodHospitalOrigem.HasValue Then
                    _refCodHospitalOrigem = New BOHospital
                Else
                    _refCodHospitalOrigem.Carrega(_CodHospitalOrigem, Nothing)
                End If
            End If

            Return _refCodHospitalOrigem
        End Get
    End Property

    ''' <summary>
    ''' Clears every code, every cached related object and the snapshot, but keeps CurrentDB.
    ''' EquipamentoHospital goes back to Nothing, not an empty string.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodRegiao = Nothing
        _refCodRegiao = Nothing
        _CodHospitalPreferencia = Nothing
        _CodEspecialidade = Nothing
        _refCodEspecialidade = Nothing
        _CodHospital = Nothing
        _refCodHospital = Nothing
        _Ordem = Nothing
        _Tstamp = Nothing
        _Clone = Nothing
        _TipoHospital = Nothing
        _CodCidade = Nothing
        _refCodCidade = Nothing
        _CodSingular = Nothing
        _refCodSingular = Nothing
        _CodTipoSocorro = Nothing
        _refCodTipoSocorro = Nothing
        _EquipamentoHospital = Nothing
        _CodHospitalOrigem = Nothing
        _refCodHospitalOrigem = Nothing
    End Sub

    Public Function Carrega(ByVal CodHospitalPreferencia As Integer, ByVal Opcoes As BOOpcoes) As Boolean
        Dim RetVal As Boolean

        ' Fills the fields by key, then drops every cached related object so the lazy properties
        ' reload against the codes just read instead of returning objects from an earlier state.
        RetVal = DBHospitalPreferencia.Carrega(Me, CodHospitalPreferencia, Opcoes)
        _refCodRegiao = Nothing
        _refCodEspecialidade = Nothing
        _refCodHospital = Nothing
        _refCodCidade = Nothing
        _refCodSingular = Nothing
        _refCodTipoSocorro = Nothing
        _refCodHospitalOrigem = Nothing


        If RetVal Then
            ' Clona runs after the caches are cleared. The new snapshot's own _Clone receives
            ' whatever _Clone held at this moment.
            _Clone = Clona()
            Return RetVal
        Else
            ' A failed load leaves no snapshot; the DB result is returned in both branches.
            _Clone = Nothing
            Return RetVal
        End If

    End Function

    'Para pesquisa que trás poucos resultados podemos carregar uma lista já com os objetos preenchidos, criamos então a lista e a enviamos para ca ser carregada
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroHospitalPreferencia, ByVal Opcoes As BOOpcoes, _
    Optional ByVal MaxReg As Integer = 0)
        ' Forwards the caller's MaxReg and Nothing as the exception list.
        DBHospitalPreferencia.CarregaListaAK1Excecao(oList, Filtro, Nothing, Opcoes, MaxReg)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroHospitalPreferencia, ByVal oExceptionList As Object, ByVal Opcoes As BOOpcoes)
        ' Unlike CarregaListaAK1, this variant takes no record limit and always passes 0.
        DBHospitalPreferencia.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, Opcoes, 0)
    End Sub

    'Para pesquisas que trazem muitos registros podemos carregar um array de objetos BO, e nao colocamos no cache isto
    Public Shared Function CarregaArray(ByVal Filtro As FiltroHospitalPreferencia, ByVal Opcoes As BOOpcoes) As BOHospitalPreferencia()
        Dim RetVal() As BOHospitalPreferencia

        ' The limit is fixed at 0. Each returned element then gets its own snapshot, just as
        ' Carrega gives one to a single record; a Nothing result is returned unchanged.
        RetVal = DBHospitalPreferencia.CarregaArray(Filtro, Opcoes, 0)
        If Not RetVal Is Nothing Then
            Dim i As Integer
            For i = 0 To RetVal.Length - 1
                RetVal(i)._Clone = RetVal(i).Clona
            Next
        End If

        Return RetVal
    End Function

    'PAra pesquisas que trazem muitos registroos podemos carregar um DataTable populado, e não colocamos no cache isto
    Public Shared Function CarregaDT(ByVal Filtro As FiltroHospitalPreferencia, ByVal Opcoes As BOOpcoes) As DataTable

        ' Rows come back as a DataTable, so no snapshot is taken; the limit is fixed at 0.
        Return DBHospitalPreferencia.CarregaDT(Filtro, Opcoes, 0)

    End Function

    Public Shared Function CarregaHospitaisPorPreferencia(ByVal Filtro As FiltroHospitalPreferencia, ByVal Opcoes As BOOpcoes, Optional ByVal MaxReg As Integer = 0) As DataTable

        ' Unlike CarregaDT, this query passes the caller's MaxReg through.
        Return DBHospitalPreferencia.CarregaHospitaisPorPreferencia(Filtro, Opcoes, MaxReg)

    End Function

    Public Sub Salva(ByVal Opcoes As BOOpcoes)

        'se já teve um registro salvo então estamos apenas atualizando este
        'caso contrário, estamos tentando Incluir um novo registro, o objeto pode estar com Null, ou com o CodHospitalPreferencia preenchido (forçar ID) num banco que nao tem AutoInc ou Identity
        'ele pode estar com esta propriedade preenchida apenas para atualizar
        'mas não deve  inserir um novo registro com CodHospitalPreferencia<>null num banco que não esteja sem AutoInc
        If _CodHospital Is Nothing Then
            Throw New System.ApplicationException("Hospital: " & "Campo obrigatório não preenchido.")
        End If
        If _Ordem Is Nothing Then
            Throw New System.ApplicationException("Ordem : " & "Campo obrigatório não preenchido.")
        End If
        ' Reached only when hospital and order are set; every other code may still be Nothing when
        ' the object is handed to DBHospitalPreferencia.Salva.
        DBHospitalPreferencia.Salva(Me, Opcoes)

    End Sub

    Public Sub Remove(ByVal Opcoes As BOOpcoes)

        ' The key and Tstamp must both be present. Each missing value raises an
        ' ApplicationException with a fixed Portuguese message, and the DB layer is not called.
        If _CodHospitalPreferencia Is Nothing Then
            Throw New System.ApplicationException("Este registro não foi salvo no banco de dados para poder ser removido.")
        End If
        If _Tstamp Is Nothing Then
            Throw New System.ApplicationException("Este registro ainda não foi salvo no banco de dados para poder ser removido.")
        End If
        DBHospitalPreferencia.Remove(Me, Opcoes)

    End Sub

    Public Function Clona() As BOHospitalPreferencia
        ' Copies the scalar fields, including the current _Clone reference, but neither CurrentDB
        ' nor any cached related object. The copy's lazy properties therefore load their own
        ' instances on first read.
        Dim RetVal As New BOHospitalPreferencia
        RetVal._Clone = _Clone
        RetVal._CodRegiao = _CodRegiao
        RetVal._CodEspecialidade = _CodEspecialidade
        RetVal._CodHospitalPreferencia = _CodHospitalPreferencia
        RetVal._CodHospital = _CodHospital
        RetVal._Ordem = _Ordem
        RetVal._Tstamp = _Tstamp
        RetVal._CodCidade = _CodCidade
        RetVal._CodSingular = _CodSingular
        RetVal._CodTipoSocorro = _CodTipoSocorro
        RetVal._EquipamentoHospital = _EquipamentoHospital
        RetVal._TipoHospital = _TipoHospital
        RetVal._CodHospitalOrigem = _CodHospitalOrigem

        Return RetVal
    End Function
End Class
