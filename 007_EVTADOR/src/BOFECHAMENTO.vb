' Holds one closing record as nullable fields, with Nothing meaning "not set", and hands all
' database work to DBFechamento, which fills or reads this object through Me. The Singular and
' Usuario properties lazily load the related BOSingular and BOUsuario from the CodSingular and
' CodUsuario keys, and reload them when a key changes. CurrentDB is copied into those related
' objects each time they are created or reloaded. Carrega clears both cached related objects,
' Salva insists on five filled fields before writing, and Remove needs both CodFechamento and
' Tstamp set, as after a load.
Imports TeldeRex


Public Class BOFechamento

#Region "Declarações de variáveis locais"
    ''' <summary>
    ''' Database selector handed to the related objects built by Singular and Usuario. Carrega does
    ''' not read it, and the AK1 loaders take their own UseDB argument instead.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao


Protected Friend _CodFechamento As Nullable(Of Int32)
Protected Friend _CodSingular As Nullable(Of Int32)
''' <summary>
''' Cache for the Singular property, kept in step with _CodSingular by that getter rather than by
''' the CodSingular setter.
''' </summary>
Protected Friend _refCodSingular As EVTADOR.BOSingular
Protected Friend _CodUsuario As Nullable(Of Int32)
Protected Friend _refCodUsuario As EVTADOR.BOUsuario
Protected Friend _Data As Nullable(Of DateTime)
Protected Friend _DataBase As Nullable(Of DateTime)
Protected Friend _Exclusoes As Nullable(Of Int32)
Protected Friend _Inclusoes As Nullable(Of Int32)
Protected Friend _Total As Nullable(Of Int32)
Protected Friend _Tstamp As Nullable(Of Int32)


#End Region

#Region "Propriedades usadas para acessar os dados da Tabela FECHAMENTOS"

    Public Property CurrentDB As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    Public Property CodFechamento As Nullable(Of Int32)
        Get
            Return _CodFechamento
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _CodFechamento = Value
        End Set
    End Property
    Public Property CodSingular As Nullable(Of Int32)
        Get
            Return _CodSingular
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _CodSingular = Value
        End Set
    End Property
    ''' <summary>
    ''' Reloads only when needed: when there is no cached object, when either key is empty, or when
    ''' the keys differ. Example: _CodSingular = 5 and a cached object keyed 3 leads to Carrega(5),
    ''' while both keyed 5 returns the cache with no database call. Reading this property can
    ''' therefore hit the database.
    ''' </summary>
    Public ReadOnly Property  Singular As EVTADOR.BOSingular
        Get
            Dim bRecarregar As Boolean = False

            If _refCodSingular Is Nothing Then
               _refCodSingular = New EVTADOR.BOSingular
               _refCodSingular.CurrentDB = _DefaultDB
               bRecarregar = True
            End If
            ' VB's And does not short-circuit, so each later test still runs, but by this point
            ' _refCodSingular is never Nothing.
            If Not bRecarregar And Not _CodSingular.HasValue Then
               bRecarregar = True
            End If
            If Not bRecarregar And Not _refCodSingular.CodSingular.HasValue Then
               bRecarregar = True
            End If
            If Not bRecarregar Then
               ' Reached only when both keys have values, so neither .Value call throws.
               If _refCodSingular.CodSingular.Value <> _CodSingular.Value Then
                  bRecarregar = True
               End If
            End If
            If bRecarregar Then
               ' With no key there is nothing to load, so an empty object carrying the current
               ' database is returned. This also replaces any object loaded for a previous key.
               If Not _CodSingular.HasValue Then
                  _refCodSingular = New EVTADOR.BOSingular
                  _refCodSingular.CurrentDB = _DefaultDB
               Else
                  _refCodSingular.CurrentDB = _DefaultDB
                  _refCodSingular.Carrega(_CodSingular.Value, Nothing)
               End If
            End If
            Return(_refCodSingular)
        End Get
    End Property
    Public Property CodUsuario As Nullable(Of Int32)
        Get
            Return _CodUsuario
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _CodUsuario = Value
        End Set
    End Property
    ''' <summary>
    ''' Same reload rules as Singular, applied to _CodUsuario and BOUsuario.
    ''' </summary>
    Public ReadOnly Property  Usuario As EVTADOR.BOUsuario
        Get
            Dim bRecarregar As Boolean = False

            If _refCodUsuario Is Nothing Then
               _refCodUsuario = New EVTADOR.BOUsuario
               _refCodUsuario.CurrentDB = _DefaultDB
               bRecarregar = True
            End If
            If Not bRecarregar And Not _CodUsuario.HasValue Then
               bRecarregar = True
            End If
            If Not bRecarregar And Not _refCodUsuario.CodUsuario.HasValue Then
               bRecarregar = True
            End If
            If Not bRecarregar Then
               If _refCodUsuario.CodUsuario.Value <> _CodUsuario.Value Then
                  bRecarregar = True
               End If
            End If
            If bRecarregar Then
               If Not _CodUsuario.HasValue Then
                  _refCodUsuario = New EVTADOR.BOUsuario
                  _refCodUsuario.CurrentDB = _DefaultDB
               Else
                  _refCodUsuario.CurrentDB = _DefaultDB
                  _refCodUsuario.Carrega(_CodUsuario.Value, Nothing)
               End If
            End If
            Return(_refCodUsuario)
        End Get
    End Property
    Public Property Data As Nullable(Of DateTime)
        Get
            Return _Data
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            _Data = Value
        End Set
    End Property
    Public Property DataBase As Nullable(Of DateTime)
        Get
            Return _DataBase
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            _DataBase = Value
        End Set
    End Property
    Public Property Exclusoes As Nullable(Of Int32)
        Get
            Return _Exclusoes
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _Exclusoes = Value
        End Set
    End Property
    Public Property Inclusoes As Nullable(Of Int32)
        Get
            Return _Inclusoes
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _Inclusoes = Value
        End Set
    End Property
    Public Property Total As Nullable(Of Int32)
        Get
            Return _Total
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _Total = Value
        End Set
    End Property
    Public Property Tstamp As Nullable(Of Int32)
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _Tstamp = Value
        End Set
    End Property


#End Region

#Region "Métodos para zerar o objeto e carregá-lo a partir do banco"

    ''' <summary>
    ''' Resets every record field and both cached related objects to Nothing, but leaves _DefaultDB
    ''' as it was.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodFechamento = Nothing
        _CodSingular = Nothing
        _refCodSingular = Nothing
        _CodUsuario = Nothing
        _refCodUsuario = Nothing
        _Data = Nothing
        _DataBase = Nothing
        _Exclusoes = Nothing
        _Inclusoes = Nothing
        _Total = Nothing
        _Tstamp = Nothing
    End Sub

    Public Function Carrega( _
               ByVal CodFechamento As Int32 _
               , Optional ByVal Trans As Object = Nothing _
        ) As Boolean

        ' DBFechamento fills this object's fields directly, and its success flag is returned
        ' unchanged.
        Dim bRetorno As Boolean = DBFechamento.Carrega(Me, CodFechamento, Trans)
        ' Drops the related objects so the next Singular or Usuario read is rebuilt from the newly
        ' loaded keys instead of returning objects tied to the previous record.
        _refCodSingular = Nothing
        _refCodUsuario = Nothing
        Return bRetorno
   End Function

'  AK1
   Public Function CarregaAK1( _
    ByVal CodSingular As Nullable(Of Int32)  _
    , Optional ByVal Trans As Object = Nothing _
    , optional ByVal UseDB AS eDatabases = eDatabases.Producao _
    ) As Boolean

    ' Loads by CodSingular rather than CodFechamento against the database named in UseDB. Unlike
    ' Carrega, it keeps the cached related objects, so the getters rely on their key comparison to
    ' notice the change.
    Return (DBFechamento.CarregaAK1( _
                 Me, CodSingular _
                 ,Trans, UseDB _
                 ))
  End Function
   ''' <summary>
   ''' Shares one path with the exception variant by passing Nothing as the exception list. nMaxReg,
   ''' Trans and UseDB are forwarded as given, including the default 0.
   ''' </summary>
   Public shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroFechamento _
                                                            , Optional ByVal nMaxReg As  _
                                                              Int32 = 0 _
                                                            , Optional ByVal Trans As  _
                                                            Object = Nothing _
                                                            , optional ByVal UseDB AS eDatabases = eDatabases.Producao _
                               )
       DBFechamento.CarregaListaAK1Excecao(oList              _
                                            , FILTRO _
                                            , nothing _
                                            , nMaxReg _
                                            , Trans _
                                            , UseDB _
                                     )
   End Sub
   ''' <summary>
   ''' Forwards every argument unchanged, and oList is filled by DBFechamento rather than returned.
   ''' </summary>
   Public shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroFechamento _
                                            , ByVal oExceptionList As Object _
                                            , Optional ByVal nMaxReg As  _
                                              Int32 = 0 _
                                            , Optional ByVal Trans As  _
                                            Object = Nothing _
                                            , optional ByVal UseDB AS eDatabases = eDatabases.Producao _
                               )
       DBFechamento.CarregaListaAK1Excecao(oList              _
                                            , FILTRO _
                                            , oExceptionList _
                                            , nMaxReg _
                                            , Trans _
                                            , UseDB _
                                     )
   End Sub

#End Region

#Region "Métodos para salvar e remover o objeto no banco"

    Public Sub Salva( _
               Optional ByVal Trans As Object = Nothing _
               )

        ' The checks run in a fixed order (CodSingular, Data, Total, CodUsuario, DataBase), and
        ' the first empty one throws an ApplicationException with a localized message built from
        ' ML.Valor, so nothing is written. CodFechamento, Tstamp, Inclusoes and Exclusoes are not
        ' checked here.
        If Not Me._CodSingular.HasValue Then
            Throw new ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"),ML.Valor("frmFechamentosColCOD_SINGULAR")))
        End If
        If Not Me._Data.HasValue Then
            Throw new ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"),ML.Valor("frmFechamentosColDATA")))
        End If
        If Not Me._Total.HasValue Then
            Throw new ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"),ML.Valor("frmFechamentosColTOTAL")))
        End If
        If Not Me._CodUsuario.HasValue Then
            Throw new ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"),ML.Valor("frmFechamentosColCOD_USUARIO")))
        End If
        If Not Me._DataBase.HasValue Then
            Throw new ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"),ML.Valor("frmFechamentosColDATA_BASE")))
        End If


        ' Trans is passed straight through, and it is Nothing when the caller gives no
        ' transaction.
        DBFechamento.Salva(Me, Trans)

    End Sub

    Public Sub Remove( _
               Optional ByVal Trans As Object = Nothing _
               )

        ' Both the key and Tstamp must be present, as they are after a load. Either one missing
        ' gives the same localized message.
        If Not Me._CodFechamento.HasValue Then
            Throw new ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"),ML.Valor("TabFECHAMENTOSSingular").ToLower))
        End If
        If Not Me._Tstamp.HasValue Then
            Throw new ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"),ML.Valor("TabFECHAMENTOSSingular").ToLower))
        End If

        DBFechamento.Remove(Me, Trans)

    End Sub


#End Region


    ''' <summary>
    ''' obj is ByRef, so DBFechamento can assign a different object to the caller's variable, not
    ''' only change the fields of the existing one.
    ''' </summary>
    Public Shared Sub AtualizaValores(ByRef obj as BOFechamento, optional ByVal Trans as Object = Nothing)
        DBFechamento.AtualizaValores(obj, Trans)
    End Sub
End Class
