' Represents one questionnaire record (code, name, type, order, active flag, severity weight,
' function and a timestamp) and delegates loading, listing, saving and removing to DBQuestionario.
' The Nome setter, Salva and Remove enforce length and required-field rules first, with messages
' localized through ML.Valor. CarregaListaAK1Cache keeps a lock-protected cache of list items per
' database and filter, shared by all callers. Repeated fills of a list control reuse the last
' loaded items. The database is only asked for row count and highest timestamp once the refresh
' interval has passed.
Imports System.Collections.Generic
Imports TeldeRex
Imports SyleNia

Public Class BOQuestionario
#Region "Propriedades e Variaveis"
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property
    Protected Friend _Ativo As System.Nullable(Of Boolean)
    Public Property Ativo() As System.Nullable(Of Boolean)
        Get
            Return _Ativo
        End Get
        Set(ByVal Value As System.Nullable(Of Boolean))
            _Ativo = Value
        End Set
    End Property
    Protected Friend _CodQuestionario As System.Nullable(Of Integer)
    Public Property CodQuestionario() As System.Nullable(Of Integer)
        Get
            Return _CodQuestionario
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _CodQuestionario = Value
        End Set
    End Property
    Protected Friend _Funcao As System.Nullable(Of Integer)
    Protected Friend _Nome As String
    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal Value As String)
            ' Nothing is accepted. Any other value longer than 30 characters is rejected before
            ' assignment, so the field keeps its previous value. The message receives the
            ' localized column label, the limit "30" and the rejected text.
            If Value IsNot Nothing AndAlso Value.Length > 30 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmQuestionariosColNOME"), "30", Value))
            End If
            _Nome = Value
        End Set
    End Property
    Protected Friend _Ordem As System.Nullable(Of Integer)
    Public Property Ordem() As System.Nullable(Of Integer)
        Get
            Return _Ordem
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _Ordem = Value
        End Set
    End Property
    Protected Friend _Tipo As System.Nullable(Of Integer)
    Public Property Tipo() As System.Nullable(Of Integer)
        Get
            Return _Tipo
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _Tipo = Value
        End Set
    End Property
    ''' <summary>
    ''' Remove refuses to run while this is Nothing. Within this class it is only ever cleared, by
    ''' ZeraObjeto.
    ''' </summary>
    Protected Friend _Tstamp As System.Nullable(Of Integer)
    Public Property Tstamp() As System.Nullable(Of Integer)
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _Tstamp = Value
        End Set
    End Property
    Protected Friend _PesoGravidade As System.Nullable(Of Integer)
    Public Property PesoGravidade() As System.Nullable(Of Integer)
        Get
            Return _PesoGravidade
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _PesoGravidade = Value
        End Set
    End Property

    Public Property Funcao() As System.Nullable(Of Integer)
        Get
            Return _Funcao
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _Funcao = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Clears every data field but leaves CurrentDB as it is. Nome becomes String.Empty, which
    ''' Salva treats as missing, just as it treats Nothing.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Ativo = Nothing
        _CodQuestionario = Nothing
        _Nome = String.Empty
        _Ordem = Nothing
        _Tipo = Nothing
        _PesoGravidade = Nothing
        _Funcao = Nothing
        _Tstamp = Nothing
    End Sub

#Region "Cache das listas"

    ''' <summary>
    ''' Tempo de Vida Máximo de um registro de item do cache da lista de questionários
    ''' </summary>
    ''' <remarks>Configurar em segundos.</remarks>
    Private Const cCacheListaTempoMinimoRefresh As Integer = 900 ' 15 Minutos (Configurar em Segundos)

    ''' <summary>
    ''' Retorna a lista de questionários do cache, se tiver. Caso contrário depois
    ''' que o tempo do cache definido se cumprir, recarrega.
    ''' </summary>
    ''' <param name="oList">Objeto tipo Lista do Framework de interface (Ex: WTC, RadComboBox...etc)</param>
    ''' <remarks></remarks>
    Public Shared Sub CarregaListaAK1Cache(ByVal oList As Object, ByVal Filtro As FiltroQuestionario, Optional ByVal UseDB As eDatabases = eDatabases.Producao)

        ' DBQuestionario.InfoDados fills this with the current row count (nConta) and highest
        ' timestamp (nMaxTS) for the filter. These are compared with the cached entry to decide
        ' whether to reload.
        Dim cii As CacheInfoDados

        ' Static locals in a Shared method exist once for the whole class, so every caller shares
        ' this map. It holds one list of cache entries per database, and each entry is keyed by a
        ' cloned filter or by no filter.
        Static lo As New Dictionary(Of eDatabases, Generic.List(Of CacheListItemInfo))

        Static loSync As New Object ' sincronização de acesso ao lo (está declarada aqui para estar ao alcance das threads nb)

        Try
            ' The lookup, the database check and any reload all run inside one lock. Concurrent
            ' callers therefore wait for each other, and a slow reload for one database or filter
            ' also holds up callers asking for others.
            SyncLock loSync
                Dim liCache As Integer
                Dim cliCache As CacheListItemInfo = Nothing
                ' One clock reading per call, taken from BOMisc.DataHoraAtual. It is used both to
                ' measure the elapsed time and as the new last-check time.
                Dim dtUltimaChecagem As DateTime = BOMisc.DataHoraAtual(Nothing, Nothing)

                ' Check cache (no servidor)
                liCache = 0
                Dim lCache As Generic.List(Of CacheListItemInfo)
                If lo.ContainsKey(UseDB) Then
                    lCache = lo.Item(UseDB)
                Else
                    ' A database seen for the first time gets a fresh list. That list is only
                    ' stored in lo at the end, after the items were loaded and copied to oList, so
                    ' a failed first load leaves nothing in the map.
                    lCache = New Generic.List(Of CacheListItemInfo)
                End If
                ' Linear search. An entry without a filter matches a call without a filter. An
                ' entry with a filter matches when its EhIgual returns True for the requested
                ' filter.
                While liCache < lCache.Count
                    If lCache(liCache).Filtro Is Nothing AndAlso Filtro Is Nothing Then
                        cliCache = lCache(liCache) ' achou.
                        Exit While
                    ElseIf Not lCache(liCache).Filtro Is Nothing Then
                        If DirectCast(lCache(liCache).Filtro, FiltroQuestionario).EhIgual(Filtro) Then
                            cliCache = lCache(liCache)
                            Exit While
                        End If
                    End If
                    liCache += 1
                End While

                ' Reaching the end of the list without a match means this database and filter pair
                ' has not been cached yet.
                If liCache = lCache.Count Then
                    ' É a primeira vez que carrega essa lista no cache.
                    cliCache = New CacheListItemInfo()
                    If Not Filtro Is Nothing Then
                        ' The filter is cloned so that later changes the caller makes to its own
                        ' filter object cannot alter the stored key.
                        cliCache.Filtro = Filtro.Clone
                    End If
                    lCache.Add(cliCache)
                End If

                ' Worked example: an entry last checked 600 s ago is served straight from memory.
                ' At 901 s, which is over the 900 s in cCacheListaTempoMinimoRefresh, the database
                ' is asked again.
                If cliCache.oaItems Is Nothing OrElse dtUltimaChecagem.Subtract(cliCache.dtUltimaChecagem).TotalSeconds > cCacheListaTempoMinimoRefresh Then
                    ' Expirou o tempo do cache ou é a inicialização do objeto de cache, checa registros alterados.
                    cliCache.dtUltimaChecagem = dtUltimaChecagem

                    DBQuestionario.InfoDados(cii, Filtro, Nothing, UseDB)
                    ' A reload happens on first use, when BOMisc.Mudou reports a different highest
                    ' timestamp, or when the row count differs from the number of cached items.
                    If cliCache.oaItems Is Nothing OrElse BOMisc.Mudou(cii.nMaxTS, cliCache.nMaxTS) OrElse BOMisc.Mudou(cii.nConta, cliCache.oaItems.Length) Then
                        ' Recarrega o Combo.
                        Dim alItems As New ArrayList
                        Dim lili As New ListItem
                        ' A temporary TComboBox is filled by the same DBQuestionario loader that
                        ' CarregaListaAK1 uses. Its items are then copied into a ListItem array
                        ' kept on the cache entry.
                        Dim ocbTemp As New TComboBox
                        DBQuestionario.CarregaListaAK1Excecao(ocbTemp, Filtro, Nothing, 0, Nothing, UseDB)
                        For Each lili In ocbTemp.Items
                            alItems.Add(lili)
                        Next
                        cliCache.oaItems = CType(alItems.ToArray(GetType(ListItem)), ListItem())
                        cliCache.nMaxTS = cii.nMaxTS
                        cliCache.dtUltimaChecagem = dtUltimaChecagem
                    End If

                End If

                ' The caller's list is cleared and refilled from the cached array whether or not a
                ' reload took place. oList is late bound, so it must expose Items with Clear and
                ' AddRange.
                oList.Items.Clear()
                oList.Items.AddRange(cliCache.oaItems)
                If lo.ContainsKey(UseDB) = False Then
                    lo.Add(UseDB, lCache)
                End If

            End SyncLock
        Catch oExcept As Exception
            ' Any failure, including one from the data layer, is wrapped in a single
            ' ApplicationException that keeps the original as its inner exception.
            Throw New ApplicationException("Erro ao carregar o cache da lista de questionários.", oExcept)
        End Try
    End Sub
#End Region

#Region "Load"
    Public Function Carrega(ByVal CodQuestionario As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

        Return DBQuestionario.Carrega(Me, CodQuestionario, Trans)

    End Function

    Public Function CarregaAK1(ByVal FiltroNome As String, ByVal Tipo As System.Nullable(Of Integer), Optional ByVal Trans As Object = Nothing) As Boolean

        Return DBQuestionario.CarregaAK1(Me, FiltroNome, Tipo, Trans)

    End Function

    ''' <summary>
    ''' Uncached fill that goes straight to the database on every call, passing Nothing as the
    ''' exception list.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroQuestionario, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        DBQuestionario.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
    End Sub

    ''' <summary>
    ''' Always targets Producao, because this overload has no database parameter.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroQuestionario, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBQuestionario.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, eDatabases.Producao)
    End Sub

    Public Shared Function CarregaArray(ByVal Filtro As FiltroQuestionario, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOQuestionario()

        Return DBQuestionario.CarregaArray(Filtro, nMaxReg, Trans, UseDB)

    End Function
#End Region

#Region "Persistência"

    ''' <summary>
    ''' Tipo, Nome, Ordem and Ativo are required and are checked in that order; the first gap
    ''' raises. In VB, comparing Nothing with String.Empty using = gives True, so a Nothing name
    ''' fails as well. CodQuestionario, Funcao, PesoGravidade and Tstamp are not checked here.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If _Tipo Is Nothing Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmQuestionariosColTIPO")))
        If _Nome = String.Empty Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmQuestionariosColNOME")))
        If _Ordem Is Nothing Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmQuestionariosColORDEM")))
        If _Ativo Is Nothing Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmQuestionariosColATIVO")))

        DBQuestionario.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Both the code and Tstamp must be present. Each failure raises the same localized
        ' message, naming the table in lower case.
        If Me._CodQuestionario Is Nothing Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabQUESTIONARIOSSingular").ToLower))
        If Me._Tstamp Is Nothing Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabQUESTIONARIOSSingular").ToLower))

        DBQuestionario.Remove(Me, Trans)
    End Sub

#End Region

End Class
