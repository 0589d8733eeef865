' Holds one conduta record and validates it before saving or removing it. Loading, saving,
' removing and list filling are all handed to DBConduta. CarregaListaAK1Cache sits in front of
' that loader with a shared cache, kept per database and per filter, that checks for changes at
' most every 900 seconds. Data reaches a list through DBConduta, is cached as a ListItem array,
' and is then copied into the caller's list on each call.
Imports SyleNia
Imports TeldeRex

''' --------------------------------------------------------------------------
''' <summary>
''' Esta tabela armazena as condutas que são aplicadas para o tratamento de ocorrências
''' durante a execução do chamado. A conduta, que será executada pela médica reguladora, deverá ser aplicada para sanar a necessidade gerada pelo chamado. A conduta com hospitalização deverá ser utilizada apenas para enquadramento estatístico e não para definição de tratamento.
''' </summary>
''' --------------------------------------------------------------------------
Public Class BOConduta

#Region "Declarações"

    ''' <summary>
    ''' Starts as Producao and is changed only through CurrentDB.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

    ''' <summary>
    ''' These fields are Protected Friend, so other code in the assembly can set them directly and
    ''' skip the length checks in the Nome and UrlHelp setters.
    ''' </summary>
    Protected Friend _Ativo As Nullable(Of Boolean)
    Protected Friend _CodConduta As Nullable(Of Integer)
    Protected Friend _Nome As String
    Protected Friend _Tstamp As Nullable(Of Integer)
    Protected Friend _UrlHelp As String

    ''' <summary>
    ''' This is the number of seconds that must pass before a cached list is checked against the
    ''' database again: 900 s is 15 minutes.
    ''' </summary>
    Private Const cCacheListaTempoMinimoRefresh As Integer = 900

#End Region

    Public Property CurrentDB() As eDatabases
        Get
            Return Me._DefaultDB
        End Get
        Set(value As eDatabases)
            Me._DefaultDB = value
        End Set
    End Property

    Public Property Ativo() As Nullable(Of Boolean)
        Get
            Return Me._Ativo
        End Get
        Set(value As Nullable(Of Boolean))
            Me._Ativo = value
        End Set
    End Property

    Public Property CodConduta() As Nullable(Of Integer)
        Get
            Return Me._CodConduta
        End Get
        Set(value As Nullable(Of Integer))
            Me._CodConduta = value
        End Set
    End Property

    Public Property Nome() As String
        Get
            Return Me._Nome
        End Get
        Set(value As String)
            ' Names longer than 100 characters are rejected, so a 101-character value throws and
            ' leaves _Nome unchanged. The message text comes from ML.Valor.
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), _
                        ML.Valor("frmCondutasColNOME"), "100", value))
            End If

            Me._Nome = value
        End Set
    End Property

    Public Property Tstamp() As Nullable(Of Integer)
        Get
            Return Me._Tstamp
        End Get
        Set(value As Nullable(Of Integer))
            Me._Tstamp = value
        End Set
    End Property

    Public Property UrlHelp() As String
        Get
            Return Me._UrlHelp
        End Get
        Set(value As String)
            ' The limit for UrlHelp is 200 characters, twice the limit for Nome, and the error
            ' uses the same localized message.
            If value.Length > 200 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), _
                        ML.Valor("frmCondutasColURL_HELP"), "200", value))
            End If

            Me._UrlHelp = value
        End Set
    End Property


    ''' <summary>
    ''' Strings are reset to String.Empty and the other fields to Nothing. In VB an empty string and
    ''' Nothing are equal under =, so Salva treats both as not filled in.
    ''' </summary>
    Protected Sub ZeraObjeto()

        Me._Ativo = Nothing
        Me._CodConduta = Nothing
        Me._Nome = String.Empty
        Me._Tstamp = Nothing
        Me._UrlHelp = String.Empty
    End Sub

    Public Function Carrega(ByVal CodConduta As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        ' Returns the Boolean from DBConduta.Carrega, which receives this instance to fill.
        Return DBConduta.Carrega(Me, CodConduta, Trans)
    End Function

    Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
        ' CBool converts whatever DBConduta.CarregaAK1 returns into the Boolean this method
        ' promises.
        Return CBool(DBConduta.CarregaAK1(Me, FiltroNome, Trans))
    End Function

    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroConduta, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        ' Passing Nothing as the exception list gives the plain, unfiltered version of the
        ' exception-list loader.
        DBConduta.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroConduta, _
        ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        ' This overload has no UseDB parameter, so it always reads from Producao.
        DBConduta.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, eDatabases.Producao)
    End Sub

    ''' <summary>
    ''' oList is used late-bound and must expose Items with Clear and AddRange. The Static
    ''' dictionary belongs to this Shared method, so every caller shares one cache keyed by database
    ''' and then by filter.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Cache(ByVal oList As Object, ByVal Filtro As FiltroConduta, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        Dim oaListItemCache As List(Of CacheListItemInfo)
        Dim oCacheItem As CacheListItemInfo = Nothing
        Dim InfoCache As CacheInfoDados
        Dim nPosCache As Integer
        Static ocacheList As New Dictionary(Of eDatabases, List(Of CacheListItemInfo))

        Try
            Static oLock As New Object
            ' All lookups, refreshes and list copies run under one lock, so only one thread at a
            ' time can read or change the shared cache.
            SyncLock oLock
                Dim dtAgora As Date = BOMisc.DataHoraAtual()
                nPosCache = 0
                If ocacheList.ContainsKey(UseDB) Then
                    oaListItemCache = ocacheList.Item(UseDB)
                Else
                    oaListItemCache = New List(Of CacheListItemInfo)
                End If
                ' This is a linear search. A Nothing filter matches only an entry stored without a
                ' filter, and any other entry matches through FiltroConduta.EhIgual.
                While nPosCache < oaListItemCache.Count
                    If oaListItemCache(nPosCache).Filtro Is Nothing AndAlso Filtro Is Nothing Then
                        oCacheItem = oaListItemCache(nPosCache)
                        Exit While
                    Else
                        If Not oaListItemCache(nPosCache).Filtro Is Nothing AndAlso DirectCast(oaListItemCache(nPosCache).Filtro, FiltroConduta).EhIgual(Filtro) Then
                            oCacheItem = oaListItemCache(nPosCache)
                            Exit While
                        End If
                    End If
                    nPosCache += 1
                End While
                ' The loop reaches Count only when nothing matched, because a match exits early
                ' with nPosCache below Count. The new entry stores the result of Filtro.Clone as
                ' its key.
                If nPosCache = oaListItemCache.Count Then
                    oCacheItem = New CacheListItemInfo
                    If Not Filtro Is Nothing Then
                        oCacheItem.Filtro = Filtro.Clone
                    End If
                    oaListItemCache.Add(oCacheItem)
                End If
                ' The database is consulted only when the entry has never been filled or its last
                ' check is more than 900 s old. A check at 10:00:00 followed by a call at 10:10:00
                ' (600 s) reuses the items, while a call at 10:15:01 (901 s) checks again.
                If oCacheItem.oaItems Is Nothing OrElse dtAgora.Subtract(oCacheItem.dtUltimaChecagem).TotalSeconds > cCacheListaTempoMinimoRefresh Then
                    ' The check time advances even when no reload follows, so the next query waits
                    ' another 900 s.
                    oCacheItem.dtUltimaChecagem = dtAgora
                    DBConduta.InfoDados(InfoCache, Filtro, , UseDB)
                    ' The list is reloaded only when the items are missing, the maximum timestamp
                    ' differs, or the row count differs from the number of cached items.
                    If oCacheItem.oaItems Is Nothing OrElse _
                        BOMisc.Mudou(InfoCache.nMaxTS, oCacheItem.nMaxTS) OrElse _
                        BOMisc.Mudou(InfoCache.nConta, oCacheItem.oaItems.Length) Then
                        Dim oaNewItems As New ArrayList
                        Dim oNovoItem As New ListItem
                        ' A temporary TComboBox lets the normal list loader fill the items, which
                        ' are then copied into a ListItem array.
                        Dim oTempCombo As New TComboBox

                        DBConduta.CarregaListaAK1Excecao(oTempCombo, Filtro, , , , UseDB)
                        For Each oNovoItem In oTempCombo.Items
                            oaNewItems.Add(oNovoItem)
                        Next
                        oCacheItem.oaItems = CType(oaNewItems.ToArray(GetType(ListItem)), ListItem())
                        oCacheItem.nMaxTS = InfoCache.nMaxTS
                        oCacheItem.dtUltimaChecagem = dtAgora
                    End If
                End If
                ' The caller's list is cleared and refilled from the cached array on every call,
                ' whether or not a reload happened.
                oList.Items.Clear()
                oList.Items.AddRange(oCacheItem.oaItems)
                ' A new database's entry list is added to the dictionary only here, after its
                ' items were filled.
                If Not ocacheList.ContainsKey(UseDB) Then
                    ocacheList.Add(UseDB, oaListItemCache)
                End If
            End SyncLock
        Catch erro As Exception
            ' Any failure, including one from the loader, is wrapped with the original exception
            ' as the inner exception.
            Throw New ApplicationException("Erro ao carregar o cache da lista de condutas.", erro)
        End Try
    End Sub

    Public Shared Function CarregaArray(ByVal Filtro As FiltroConduta, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOConduta()
        Return DBConduta.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' Nome, UrlHelp and Ativo are required here, while CodConduta is not.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If _Nome = String.Empty Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmCondutasColNOME")))
        End If
        If _UrlHelp = String.Empty Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmCondutasColURL_HELP")))
        End If
        If _Ativo Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmCondutasColATIVO")))
        End If

        DBConduta.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Removing needs both the key and Tstamp. A missing value for either one raises the same
        ' "not yet saved" message.
        If _CodConduta Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabCONDUTASSingular").ToLower))
        End If
        If _Tstamp Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabCONDUTASSingular").ToLower))
        End If

        DBConduta.Remove(Me, Trans)
    End Sub

    Public Overrides Function ToString() As String
        ' Returns Nome, so a list that shows this object displays its name.
        Return Me.Nome
    End Function

End Class
