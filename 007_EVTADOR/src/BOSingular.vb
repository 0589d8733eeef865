' Holds one record with an external code, name, active flag and unit link, and delegates loading,
' lookup by name, list and array filling, saving, removal and a price-table query to DBSingular.
' The string setters enforce length limits of 10 characters for CodExterno and 50 for Nome.
' Unidade lazily loads the BOUnidade for CodUnidade and keeps the cached instance while its Cod
' matches; Carrega clears that cache. Saving and removal run field checks that raise
' ApplicationException before any database call.
Imports System
Imports TeldeRex

<Serializable()> _
Public Class BOSingular
    ''' <summary>
    ''' Defaults to Producao; Unidade applies it to the BOUnidade just before loading it.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property

    ''' <summary>
    ''' Joins code and name with a dash: CodExterno "A1" and Nome "Centro" give "A1 - Centro", and
    ''' an unset part leaves its side blank.
    ''' </summary>
    Public ReadOnly Property DomeDisplay()
        Get
            Return String.Format("{0} - {1}", CodExterno, Nome)
        End Get
    End Property

    '*----------------------------------------------------------------------------------------'
    '*	PROPRIEDADES                                                                          '
    '*----------------------------------------------------------------------------------------'
    Protected Friend _CodExterno As String

    Public Property CodExterno() As String
        Get
            Return _CodExterno
        End Get
        Set(ByVal Value As String)
            ' Value must not be Nothing, since Length is read first; an 11-character code raises
            ' with the localized field name, the limit "10" and the rejected value.
            If value.Length > 10 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmSingularesColCOD_EXTERNO"), "10", value))
            Else
                _CodExterno = value
            End If
        End Set
    End Property

    Protected Friend _CodSingular As Nullable(Of Integer)

    Public Property CodSingular() As Nullable(Of Integer)
        Get
            Return _CodSingular
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodSingular = value
        End Set
    End Property

    Protected Friend _Nome As String

    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal Value As String)
            ' Same rule as CodExterno, with a 50-character limit.
            If value.Length > 50 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmSingularesColNOME"), "50", value))
            Else
                _Nome = value
            End If
        End Set
    End Property

    Protected Friend _Tstamp As Nullable(Of Integer)

    Public Property Tstamp() As Nullable(Of Integer)
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _Tstamp = value
        End Set
    End Property

    Protected Friend _Ativo As Nullable(Of Boolean)

    Public Property Ativo() As Nullable(Of Boolean)
        Get
            Return _Ativo
        End Get
        Set(ByVal Value As Nullable(Of Boolean))
            _Ativo = value
        End Set
    End Property

    Protected Friend _CodUnidade As Nullable(Of Integer)

		Public Property CodUnidade() As Nullable(Of Integer)
			Get
				Return _CodUnidade
			End Get
			Set(ByVal Value As Nullable(Of Integer))
        _CodUnidade = value
      End Set
    End Property

  Protected Friend _refCodUnidade As BOUnidade

  Public ReadOnly Property Unidade() As BOUnidade
    Get
      ' A reload happens when nothing is cached, CodUnidade is empty, the cached unit has no Cod,
      ' or its Cod differs. With CodUnidade 3 and a cached unit whose Cod is 3, the cache is
      ' returned without touching the database.
      Dim needRefresh As Boolean = False

      ' The BOUnidade built here is given this record's CurrentDB before it loads.
      If _refCodUnidade Is Nothing Then
        _refCodUnidade = New BOUnidade
        needRefresh = True
      End If

      If Not needRefresh And Not _CodUnidade.HasValue Then
        needRefresh = True
      End If

      If Not needRefresh And Not _refCodUnidade.Cod.HasValue Then
        needRefresh = True
      End If

      If Not needRefresh Then
        If _refCodUnidade.Cod.Value <> _CodUnidade.Value Then
          needRefresh = True
        End If
      End If

      If needRefresh Then
        ' Without a CodUnidade, a blank BOUnidade replaces the cache on every read; with one, the
        ' existing instance is reloaded in place.
        If Not _CodUnidade.HasValue Then
          _refCodUnidade = New BOUnidade
        Else
          _refCodUnidade.CurrentDB = _DefaultDB
          _refCodUnidade.Carrega(_CodUnidade.Value)
        End If
      End If

      Return _refCodUnidade
    End Get
  End Property

  Protected Sub ZeraObjeto()
    ' Strings go to String.Empty and nullables to Nothing, and the cached unit is dropped so the
    ' next Unidade read rebuilds it.
    _CodExterno = String.Empty
    _CodSingular = Nothing
    _Nome = String.Empty
    _Tstamp = Nothing
    _Ativo = Nothing
    _CodUnidade = Nothing
    _refCodUnidade = Nothing
  End Sub

  Public Function Carrega(ByVal CodSingular As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
    ' After the database layer fills the fields, the cached unit is cleared because CodUnidade may
    ' now point to a different unit.
    Dim ret As Boolean = DBSingular.Carrega(Me, CodSingular, Trans)
    _refCodUnidade = Nothing

    Return ret
  End Function

  Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Boolean
    ' Loads this object by name through DBSingular.CarregaAK1 and returns its success flag.
    Return DBSingular.CarregaAK1(Me, FiltroNome, Trans)
  End Function

  Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroSingular, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
    ' Passes Nothing as the exception list; CarregaListaAK1Excecao is the overload that supplies
    ' one.
    DBSingular.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
  End Sub

  Public Shared Sub CarregaListaAK1AsList(ByVal oList As List(Of SyleNia.ListItem), ByVal Filtro As FiltroSingular, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
    ' Runs the same query but fills a List(Of SyleNia.ListItem) instead of an untyped list.
    DBSingular.CarregaListaAK1ExcecaoAsList(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
  End Sub

  Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroSingular, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
    DBSingular.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, UseDB)
  End Sub

  Public Shared Function CarregaArray(ByVal Filtro As FiltroSingular, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOSingular()
    ' Returns the BOSingular array that DBSingular builds for the filter, with nMaxReg forwarded
    ' unchanged.
    Return DBSingular.CarregaArray(Filtro, nMaxReg, Trans)
  End Function

  Public Sub Salva(Optional ByVal Trans As Object = Nothing)
    ' Only Nome is required here; a Nothing name also fails, because VB equality treats Nothing as
    ' String.Empty.
    If _Nome = String.Empty Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmSingularesColNOME")))
    DBSingular.Salva(Me, Trans)
  End Sub

  Public Sub Remove(Optional ByVal Trans As Object = Nothing)
    ' Checks run in the order key, Tstamp, CodUnidade, Ativo, and the first missing field raises.
    ' The last two use fixed Portuguese text instead of ML.Valor lookups.
    If Not _CodSingular.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabSINGULARESSingular").ToLower))
    If Not _Tstamp.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabSINGULARESSingular").ToLower))
    If Not _CodUnidade.HasValue Then Throw New ApplicationException("Unidade : Campo obrigatório não preenchido.")
    If Not _Ativo.HasValue Then Throw New ApplicationException("Ativo: Campo obrigatório não preenchido.")
    DBSingular.Remove(Me, Trans)
  End Sub

  Public Shared Function CarregaTabelaPrecos(ByVal periodo As String, ByVal codUnimedAtend As Integer) As DataTable
    ' Passes the period text and code straight to DBSingular and returns its DataTable.
    Return DBSingular.CarregaTabelaPrecos(periodo, codUnimedAtend)
  End Function
End Class
