' Business object for one local-incident record: nullable fields with a 60-character limit on
' Nome, required-field checks before saving, and loading, saving and removal handed to
' DBIncidenteLocal. The shared list loader keeps a process-wide cache keyed by database and then
' by filter. It re-queries summary data at most every 900 seconds and rebuilds the item array only
' when the maximum timestamp or the row count differs from what is cached.
Imports TeldeRex

Public Class BOIncidenteLocal

    ''' <summary>
    ''' Read and written through CurrentDB; the Shared loaders below take their database from
    ''' parameters instead of this field.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    Protected Friend _Ativo As Nullable(Of System.Boolean)
    Public Property Ativo() As Nullable(Of System.Boolean)
        Get
            Return _Ativo
        End Get
        Set(ByVal Value As Nullable(Of System.Boolean))
            _Ativo = Value
        End Set
    End Property

    Protected Friend _CodIncidenteLocal As Nullable(Of System.Int32)
    Public Property CodIncidenteLocal() As Nullable(Of System.Int32)
        Get
            Return _CodIncidenteLocal
        End Get
        Set(ByVal Value As Nullable(Of System.Int32))
            _CodIncidenteLocal = Value
        End Set
    End Property

    Protected Friend _Nome As System.String
    Public Property Nome() As System.String
        Get
            Return _Nome
        End Get
        Set(ByVal Value As System.String)
            ' Exactly 60 characters is accepted; 61 or more throws before the field changes, so
            ' the previous name is kept.
            If Value.Length > 60 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmIncidentesLocaisColNOME"), "60", Value))
            End If
            _Nome = Value
        End Set
    End Property

    Protected Friend _TipoConduta As Nullable(Of System.Int32)
    Public Property TipoConduta() As Nullable(Of System.Int32)
        Get
            Return _TipoConduta
        End Get
        Set(ByVal Value As Nullable(Of System.Int32))
            _TipoConduta = Value
        End Set
    End Property

    Protected Friend _Tstamp As Nullable(Of System.Int32)
    Public Property Tstamp() As Nullable(Of System.Int32)
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Nullable(Of System.Int32))
            _Tstamp = Value
        End Set
    End Property

    ''' <summary>
    ''' Nome is reset to String.Empty rather than Nothing, so Salva on a reset object reports the
    ''' name as missing.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Ativo = Nothing
        _CodIncidenteLocal = Nothing
        _Nome = String.Empty
        _TipoConduta = Nothing
        _Tstamp = Nothing
    End Sub

    Public Function Carrega(ByVal CodIncidenteLocal As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBIncidenteLocal.Carrega(Me, CodIncidenteLocal, Trans)
    End Function

    Public Shared Function CarregaArray(ByVal Filtro As FiltroIncidenteLocal, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOIncidenteLocal()
        ' Shared, so there is no instance CurrentDB to use; the query always goes to
        ' eDatabases.Producao.
        Return DBIncidenteLocal.CarregaArray(Filtro, nMaxReg, Trans, eDatabases.Producao)
    End Function

    Public Function CarregaAK1(ByVal FiltroNome As System.String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return CType(DBIncidenteLocal.CarregaAK1(Me, FiltroNome, Trans), Boolean)
    End Function

    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroIncidenteLocal, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        ' Same path as CarregaListaAK1Excecao, with no exception list.
        DBIncidenteLocal.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroIncidenteLocal, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBIncidenteLocal.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, eDatabases.Producao)
    End Sub

    ''' <summary>
    ''' Minimum interval between staleness checks of a cached list.
    ''' </summary>
    Private Const cCacheListaTempoMinimoRefresh As Integer = 900 ' Seg.

    Public Shared Sub CarregaListaAK1Cache(ByVal oList As Object, ByVal Filtro As FiltroIncidenteLocal, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        ' Static locals in a Shared method persist for the life of the process and are shared by
        ' every caller; oLock serializes all access to them.
        Static sCacheLista As Dictionary(Of eDatabases, List(Of CacheListItemInfo)) = New Dictionary(Of eDatabases, List(Of CacheListItemInfo))
        Static oLock As New Object

        Try

            Dim DadosInfo As CacheInfoDados

            SyncLock oLock
                Dim oaCacheList As List(Of CacheListItemInfo)
                Dim CacheInfo As CacheListItemInfo = Nothing
                Dim dtAgora As DateTime = BOMisc.DataHoraAtual(Nothing, Nothing)
                Dim nCache As Integer = 0

                If sCacheLista.ContainsKey(UseDB) Then
                    oaCacheList = sCacheLista.Item(UseDB)
                Else
                    oaCacheList = New List(Of CacheListItemInfo)
                End If

                ' A cache entry matches when both filters are Nothing, or when the stored filter's
                ' EhIgual accepts the requested one; the first match wins.
                Do While nCache < oaCacheList.Count
                    If oaCacheList.Item(nCache).Filtro Is Nothing AndAlso Filtro Is Nothing Then
                        CacheInfo = oaCacheList.Item(nCache)
                        Exit Do
                    ElseIf oaCacheList.Item(nCache).Filtro IsNot Nothing AndAlso DirectCast(oaCacheList.Item(nCache).Filtro, FiltroIncidenteLocal).EhIgual(Filtro) Then
                        CacheInfo = oaCacheList.Item(nCache)
                        Exit Do
                    End If
                    nCache += 1
                Loop

                ' The loop ran to the end without a match. The filter is cloned so that later
                ' changes to the caller's filter object cannot alter the stored key.
                If nCache = oaCacheList.Count Then
                    CacheInfo = New CacheListItemInfo
                    If Filtro IsNot Nothing Then
                        CacheInfo.Filtro = Filtro.Clone
                    End If
                    oaCacheList.Add(CacheInfo)
                End If

                ' Example: an entry last checked 899 seconds ago is served as is, while one
                ' checked 901 seconds ago queries InfoDados. A new entry has no items and always
                ' loads.
                If CacheInfo.oaItems Is Nothing OrElse dtAgora.Subtract(CacheInfo.dtUltimaChecagem).TotalSeconds > cCacheListaTempoMinimoRefresh Then
                    ' Stamped before the query, so the next check waits another 900 seconds even
                    ' when nothing changed.
                    CacheInfo.dtUltimaChecagem = dtAgora

                    DBIncidenteLocal.InfoDados(DadosInfo, Filtro, Nothing, UseDB)

                    ' A full reload happens only on a first load, or when BOMisc.Mudou flags the
                    ' maximum timestamp or the row count against the cached array length.
                    If CacheInfo.oaItems Is Nothing OrElse BOMisc.Mudou(DadosInfo.nMaxTS, CacheInfo.nMaxTS) OrElse BOMisc.Mudou(DadosInfo.nConta, CacheInfo.oaItems.Length) Then
                        Dim oaLista As New ArrayList
                        Dim listitem As SyleNia.ListItem = New SyleNia.ListItem
                        Dim oTemp As New SyleNia.TComboBox

                        ' Fills a throwaway combo box with every matching row (no row limit, no
                        ' transaction), then copies its items into a typed array that is stored in
                        ' the entry.
                        DBIncidenteLocal.CarregaListaAK1Excecao(oTemp, Filtro, Nothing, 0, Nothing, UseDB)
                        For Each listitem In oTemp.Items
                            oaLista.Add(listitem)
                        Next

                        CacheInfo.oaItems = oaLista.ToArray(GetType(SyleNia.ListItem))
                        CacheInfo.nMaxTS = DadosInfo.nMaxTS
                        CacheInfo.dtUltimaChecagem = dtAgora

                    End If

                End If

                ' oList is late-bound and must expose Items with Clear and AddRange. Each list
                ' filled from one entry receives the same ListItem instances.
                oList.Items.Clear()
                oList.Items.AddRange(CacheInfo.oaItems)

                ' A list created for a new database is registered only after a successful fill. If
                ' anything above throws, that list is not stored and the next call starts fresh.
                If sCacheLista.ContainsKey(UseDB) = False Then
                    sCacheLista.Add(UseDB, oaCacheList)
                End If

            End SyncLock

        Catch ex As Exception
            ' Every failure inside the lock, including database errors, is rewrapped with the
            ' original as the inner exception.
            Throw New ApplicationException("Erro ao carregar o cache da lista de incidentes locais.", ex)
        End Try
    End Sub

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)

        ' Checks run in the order conduct type, name, active flag, and only the first missing
        ' field is reported.
        If Not _TipoConduta.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmIncidentesLocaisColTIPO_CONDUTA")))
        End If

        ' VB string comparison treats Nothing as equal to String.Empty, so a Nothing name is
        ' caught here too.
        If _Nome = String.Empty Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmIncidentesLocaisColNOME")))
        End If

        If Not _Ativo.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmIncidentesLocaisColATIVO")))
        End If

        DBIncidenteLocal.Salva(Me, Trans)

    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)

        ' Both the key and the timestamp must be set before removal, and either one missing gives
        ' the same not-yet-saved message.
        If Not _CodIncidenteLocal.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabINCIDENTES_LOCAISSingular").ToLower))
        End If

        If Not _Tstamp.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabINCIDENTES_LOCAISSingular").ToLower))
        End If

        DBIncidenteLocal.Remove(Me, Trans)

    End Sub


End Class
