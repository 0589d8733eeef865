' Business object for one row with Ativo, CodIncidente, Nome and Tstamp columns, enforcing a
' 60-character limit on Nome. Instance load, save and remove calls and the static list loaders
' forward to DBIncidente. CarregaListaAK1Cache adds a lock-guarded cache of list items kept per
' database and per filter. A cached list is reused for up to 900 seconds and is rebuilt only when
' DBIncidente.InfoDados reports a changed maximum Tstamp or row count. Salva and Remove validate
' required fields before any database call.
Imports Microsoft.VisualBasic
Imports TeldeRex
Imports TeldeRex.ML
Imports SyleNia
Imports SyleNia.WO
Imports SAPHPBO.PBO
Imports System.Runtime.InteropServices

Public Class BOIncidente
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property
    'DBTypeMapping-Start
    'Map Bit
    'DBTypeMapping-End
    Protected Friend _Ativo As Boolean?
    Public Property Ativo() As Boolean?
        Get
            Return _Ativo
        End Get
        Set(ByVal Value As Boolean?)
            _Ativo = Value
        End Set
    End Property
    'DBTypeMapping-Start
    'Map Integer Identity
    'DBTypeMapping-End
    Protected Friend _CodIncidente As Integer?
    Public Property CodIncidente() As Integer?
        Get
            Return _CodIncidente
        End Get
        Set(ByVal Value As Integer?)
            _CodIncidente = Value
        End Set
    End Property
    'DBTypeMapping-Start
    'Map NVarChar
    'DBTypeMapping-End
    Protected Friend _Nome As String
    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal Value As String)
            ' Values longer than 60 characters are rejected before assignment, so a 61-character
            ' name throws and a 60-character name is stored.
            If Value.Length > 60 Then
                Throw New ApplicationException(System.String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"),
                                                                    ML.Valor("frmIncidentesColNOME"),
                                                                    "60",
                                                                    Value))
            End If
            _Nome = Value
        End Set
    End Property
    'DBTypeMapping-Start
    'Map Integer
    'DBTypeMapping-End
    Protected Friend _Tstamp As Integer?
    Public Property Tstamp() As Integer?
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Integer?)
            _Tstamp = Value
        End Set
    End Property

    ''' <summary>
    ''' Nome is reset to String.Empty rather than Nothing; Salva's = comparison treats both as empty
    ''' anyway.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Ativo = Nothing
        _CodIncidente = Nothing
        _Nome = String.Empty
        _Tstamp = Nothing
    End Sub
    ''' <summary>
    ''' Forwards to DBIncidente.Carrega and returns its result; this class holds no cached
    ''' references that would need clearing.
    ''' </summary>
    Public Function Carrega(ByVal CodIncidente As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Carrega = DBIncidente.Carrega(Me, CodIncidente, Trans)
    End Function
    Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
        CarregaAK1 = DBIncidente.CarregaAK1(Me, FiltroNome, Trans)
    End Function

    ''' <summary>
    ''' Only this list overload passes UseDB through; CarregaListaAK1Excecao and CarregaArray below
    ''' always use Producao.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroIncidente, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        DBIncidente.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroIncidente, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBIncidente.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, eDatabases.Producao)
    End Sub

    ''' <summary>
    ''' Number of seconds a cached list is reused without asking the database whether it has
    ''' changed.
    ''' </summary>
    Private Const cCacheListaTempoMinimoRefresh As Integer = 900
    Public Shared Sub CarregaListaAK1Cache(ByVal oList As Object, ByVal Filtro As FiltroIncidente, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        ' These static locals persist across calls and are shared by all callers of this Shared
        ' method: one list of cache entries per database, guarded by a single lock object.
        Static dicCache As Dictionary(Of eDatabases, System.Collections.Generic.List(Of CacheListItemInfo)) = New Dictionary(Of eDatabases, System.Collections.Generic.List(Of CacheListItemInfo))
        Static Obj As New Object
        Try
            SyncLock Obj
                Dim nVezes As Integer
                Dim itemencontrado As CacheListItemInfo = Nothing
                Dim oaCacheList As List(Of CacheListItemInfo)
                Dim agora As Date = BOMisc.DataHoraAtual()

                nVezes = 0
                If dicCache.ContainsKey(UseDB) = True Then
                    oaCacheList = dicCache.Item(UseDB)
                Else
                    oaCacheList = New System.Collections.Generic.List(Of CacheListItemInfo)
                End If
                ' Linear search for a matching entry. A stored Nothing filter matches only a
                ' Nothing argument; otherwise FiltroIncidente.EhIgual decides. Leaving without
                ' Exit Do leaves nVezes equal to Count.
                Do While nVezes < oaCacheList.Count
                    If (Not oaCacheList.Item(nVezes).Filtro Is Nothing) = False AndAlso (Filtro Is Nothing) Then
                        itemencontrado = oaCacheList.Item(nVezes)
                        Exit Do
                    End If
                    If (Not oaCacheList.Item(nVezes).Filtro Is Nothing) = True Then
                        If CType(oaCacheList.Item(nVezes).Filtro, FiltroIncidente).EhIgual(Filtro) Then
                            itemencontrado = oaCacheList.Item(nVezes)
                            Exit Do
                        End If
                    End If
                    nVezes = nVezes + 1
                Loop
                ' When nothing matched, a new entry keyed on Filtro.Clone rather than the caller's
                ' own instance is appended to the list.
                If nVezes = oaCacheList.Count Then
                    itemencontrado = New CacheListItemInfo
                    If Not Filtro Is Nothing Then
                        itemencontrado.Filtro = Filtro.Clone
                    End If
                    oaCacheList.Add(itemencontrado)
                End If
                ' Example: items last checked at 10:00:00 and requested at 10:14:00 give 840 s,
                ' which is within 900, so the cached array is reused with no query. At 10:16:00
                ' (960 s), InfoDados is consulted.
                If itemencontrado.oaItems Is Nothing = False Then
                    If agora.Subtract(itemencontrado.dtUltimaChecagem).TotalSeconds <= cCacheListaTempoMinimoRefresh Then
                        GoTo listajacarregada
                    End If
                End If
                ' The check time is stamped before querying, so even when nothing has changed, the
                ' next 900 seconds reuse the list without another InfoDados call.
                itemencontrado.dtUltimaChecagem = agora
                Dim infodados As CacheInfoDados
                Call DBIncidente.InfoDados(infodados, Filtro, , UseDB)
                ' A reload happens when there are no items yet, when BOMisc.Mudou reports that the
                ' maximum Tstamp differs from the stored one, or when the row count differs from
                ' the cached array length.
                If itemencontrado.oaItems Is Nothing = True OrElse
                    BOMisc.Mudou(infodados.nMaxTS, itemencontrado.nMaxTS) OrElse
                    BOMisc.Mudou(infodados.nConta, itemencontrado.oaItems.Length) = True Then
                    Dim alist As New ArrayList
                    Dim oItem As SyleNia.ListItem = New SyleNia.ListItem
                    Dim co As New SyleNia.TComboBox
                    ' The list is built by loading a TComboBox with no row limit and no
                    ' transaction, then copying its Items into a ListItem array stored on the
                    ' entry.
                    Call DBIncidente.CarregaListaAK1Excecao(co, Filtro, Nothing, 0, Nothing, UseDB)
                    For Each oItem In co.Items
                        alist.Add(oItem)
                    Next
                    itemencontrado.oaItems = alist.ToArray(GetType(SyleNia.ListItem))
                    itemencontrado.nMaxTS = infodados.nMaxTS
                    itemencontrado.dtUltimaChecagem = agora
                End If
listajacarregada:
                ' oList is late-bound and must expose Items with Clear and AddRange; its previous
                ' contents are replaced by the entry's items.
                oList.Items.Clear()
                oList.Items.AddRange(itemencontrado.oaItems)
                ' A list for a new database is registered only after a successful fill, so an
                ' exception before this point leaves dicCache without an entry for that database.
                If dicCache.ContainsKey(UseDB) = False Then
                    dicCache.Add(UseDB, oaCacheList)
                End If
            End SyncLock
        Catch ex As Exception
            ' Any failure, including one inside the DB calls, is rethrown with the original
            ' exception kept as the inner exception.
            Throw New ApplicationException("Erro ao carregar o cache da lista de incidentes.", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Always reads Producao, regardless of any instance's CurrentDB.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroIncidente, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOIncidente()
        CarregaArray = DBIncidente.CarregaArray(Filtro, nMaxReg, Trans, eDatabases.Producao)
    End Function
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Not _Ativo.HasValue Then
            Throw New ApplicationException(System.String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmIncidentesColATIVO")))
        End If
        ' VB string = treats Nothing and String.Empty as equal, so both an unset and a blank Nome
        ' fail here; a Nome made only of spaces passes.
        If _Nome = String.Empty Then
            Throw New ApplicationException(System.String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmIncidentesColNOME")))
        End If
        DBIncidente.Salva(Me, Trans)
    End Sub
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Removal needs both CodIncidente and Tstamp set; either one missing throws the same
        ' formatted message before DBIncidente.Remove is called.
        If Not _CodIncidente.HasValue Then
            Throw New ApplicationException(System.String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabINCIDENTESSingular").ToLower))
        End If
        If Not _Tstamp.HasValue Then
            Throw New ApplicationException(System.String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabINCIDENTESSingular").ToLower))
        End If
        DBIncidente.Remove(Me, Trans)
    End Sub

End Class
