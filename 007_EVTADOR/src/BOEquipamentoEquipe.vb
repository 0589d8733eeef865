''' <summary>
''' Holds a piece of equipment assigned to a team: name, identifier, fixed flag, status and a
''' timestamp. DBEquipamentoEquipe does all reading and writing. The Equipe property loads the
''' linked team lazily, using this object's CurrentDB, and reloads it when CodEquipe changes.
''' Carrega drops the cached team so it reloads. Salva checks the required fields, and Remove needs
''' both the key and the timestamp.
''' </summary>
Public Class BOEquipamentoEquipe

    ''' <summary>
    ''' Starts as Producao; unlike in BOEndereco, it is copied into the linked BOEquipe before every
    ''' team load.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Protected Friend _CodEqEq As Nullable(Of Int32)
    Protected Friend _CodEquipe As Nullable(Of Int32)
    ''' <summary>
    ''' Cached BOEquipe for _CodEquipe, filled by the Equipe getter; Carrega and ZeraObjeto set it
    ''' to Nothing to force a reload.
    ''' </summary>
    Protected Friend _refCodEquipe As BOEquipe
    Protected Friend _Fixo As Nullable(Of Boolean)
    Protected Friend _Identificador As String
    Protected Friend _Nome As String
    Protected Friend _Situacao As Nullable(Of Int32)
    ''' <summary>
    ''' Remove requires this value; it is filled by the load from DBEquipamentoEquipe.
    ''' </summary>
    Protected Friend _Tstamp As Nullable(Of Int32)

#Region "Propriedades Públicas"

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property

    Public Property CodEqEq() As Nullable(Of Int32)
        Get
            Return _CodEqEq
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _CodEqEq = Value
        End Set
    End Property

    Public Property CodEquipe() As Nullable(Of Int32)
        Get
            Return _CodEquipe
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _CodEquipe = Value
        End Set
    End Property

    Public ReadOnly Property Equipe() As BOEquipe
        Get
            ' Reloads when nothing is cached, when CodEquipe is empty, when the cached team has no
            ' code, or when the codes differ. Example: CodEquipe 4 with a cached team 2 reloads
            ' team 4 from CurrentDB.
            Dim bAux As Boolean = False
            If _refCodEquipe Is Nothing Then
                _refCodEquipe = New BOEquipe
                _refCodEquipe.CurrentDB = _DefaultDB
                bAux = True
            End If
            If Not bAux And Not _CodEquipe.HasValue Then bAux = True
            If Not bAux And Not _refCodEquipe.CodEquipe.HasValue Then bAux = True
            If Not bAux Then
                If _refCodEquipe.CodEquipe.Value <> _CodEquipe.Value Then bAux = True
            End If
            If bAux Then
                ' With no team code, an empty BOEquipe is returned, still tagged with this
                ' object's database.
                If Not _CodEquipe.HasValue Then
                    _refCodEquipe = New BOEquipe
                    _refCodEquipe.CurrentDB = _DefaultDB
                Else
                    _refCodEquipe.CurrentDB = _DefaultDB
                    _refCodEquipe.Carrega(_CodEquipe.Value, Nothing)
                End If
            End If
            Return _refCodEquipe
        End Get
    End Property

    Public Property Fixo() As Nullable(Of Boolean)
        Get
            Return _Fixo
        End Get
        Set(ByVal Value As Nullable(Of Boolean))
            _Fixo = Value
        End Set
    End Property

    ''' <summary>
    ''' Both string setters throw a localized ApplicationException when the value exceeds the column
    ''' size: 20 here, 50 for Nome.
    ''' </summary>
    Public Property Identificador() As String
        Get
            Return _Identificador
        End Get
        Set(ByVal Value As String)
            If Value.Length > 20 Then
                Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmEquipamentosEquipesColIDENTIFICADOR"), "20", Value))
                Exit Property
            End If
            _Identificador = Value
        End Set
    End Property

    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal Value As String)
            If Value.Length > 50 Then
                Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmEquipamentosEquipesColNOME"), "50", Value))
                Exit Property
            End If
            _Nome = Value
        End Set
    End Property

    Public Property Situacao() As Nullable(Of Int32)
        Get
            Return _Situacao
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _Situacao = Value
        End Set
    End Property

    Public Property Tstamp() As Nullable(Of Int32)
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _Tstamp = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Clears every data field and the cached team; _DefaultDB keeps its value.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodEqEq = Nothing
        _CodEquipe = Nothing
        _refCodEquipe = Nothing
        _Fixo = Nothing
        _Identificador = String.Empty
        _Nome = String.Empty
        _Situacao = Nothing
        _Tstamp = Nothing
    End Sub

    ''' <summary>
    ''' Loads the row by key and then drops the cached team, so Equipe reloads for the new
    ''' CodEquipe.
    ''' </summary>
    Public Function Carrega(ByVal CodEqEq As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim bRet As Boolean
        bRet = DBEquipamentoEquipe.Carrega(Me, CodEqEq, Trans)
        Me._refCodEquipe = Nothing
        Return bRet
    End Function

    ''' <summary>
    ''' Loads this instance by equipment name, passing Nothing for the DB layer's second argument.
    ''' </summary>
    Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBEquipamentoEquipe.CarregaAK1(Me, Nothing, FiltroNome, Trans)
    End Function

    Public Shared Function CarregaArray(ByVal Filtro As FiltroEquipamentoEquipe, Optional ByVal nMaxReg As Int32 = 0, _
    Optional ByVal Trans As Object = Nothing) As BOEquipamentoEquipe()
        Return DBEquipamentoEquipe.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroEquipamentoEquipe, _
    Optional ByVal nMaxReg As Int32 = 0, _
    Optional ByVal Trans As Object = Nothing)
        DBEquipamentoEquipe.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroEquipamentoEquipe, ByVal oExceptionList As Object, _
    Optional ByVal nMaxReg As Int32 = 0, _
    Optional ByVal Trans As Object = Nothing)
        DBEquipamentoEquipe.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' The team code and a non-empty name are required; either one missing throws before
    ''' DBEquipamentoEquipe.Salva is reached.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Not _CodEquipe.HasValue Then Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmEquipamentosEquipesColCOD_EQUIPE")))
        If _Nome = String.Empty Then Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmEquipamentosEquipesColNOME")))
        If (_Fixo.HasValue AndAlso _Fixo.Value) AndAlso Not _CodEquipe.HasValue Then Throw New System.ApplicationException(TeldeRex.ML.Valor("BOEquipamentoEquipe_EquipamentoNaoPodeSerFixoSemEquipe"))
        DBEquipamentoEquipe.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' Both the key and the timestamp must be present. Either one missing raises the same "not
    ''' saved yet" message.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Not _CodEqEq.HasValue Then Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), TeldeRex.ML.Valor("TabEQUIPAMENTOS_EQUIPESSingular").ToLower))
        If Not _Tstamp.HasValue Then Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), TeldeRex.ML.Valor("TabEQUIPAMENTOS_EQUIPESSingular").ToLower))

        DBEquipamentoEquipe.Remove(Me, Trans)
    End Sub

    ''' <summary>
    ''' Returns a DataTable of one team's equipment, built by DBEquipamentoEquipe.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal CodEquipe As Int32, _
    Optional ByVal Trans As Object = Nothing) As DataTable
        Return DBEquipamentoEquipe.CarregaDT(CodEquipe, Trans)
    End Function

End Class
