' Business object for one transport type record. It holds the fields and validates them, then
' hands loading, listing, saving and removal to DBTipoTransporte, passing itself so that layer can
' fill or read the fields. Instance methods work on the current record. Shared methods fill list
' controls or return arrays for a filter and a chosen database. CarregaListaAK1Cache keeps list
' items shared by all callers, keyed first by database and then by filter, and reloads them only
' when the InfoDados check reports a change. Salva refuses to deactivate a type that still has
' FatoCausador rows.
Imports TeldeRex

<Serializable()> Public Class BOTipoTransporte

#Region "Variáveis Internas"

    Protected Friend _Ativo As Boolean?
    ''' <summary>
    ''' Database reported by CurrentDB; it starts as Producao and ZeraObjeto leaves it alone.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Protected Friend _CodTptran As Integer?
    Protected Friend _Nome As String
    Protected Friend _Tstamp As Integer?

    ''' <summary>
    ''' Seconds a cached list entry is served without asking the database; see CarregaListaAK1Cache.
    ''' </summary>
    Private Const cCacheListaTempoMinimoRefresh As Integer = 900

#End Region


#Region "Propriedades"


    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    ''' <param name="Ativo">NN: 0</param>
    Public Property Ativo() As Boolean?
        Get
            Return _Ativo
        End Get
        Set(ByVal value As Boolean?)
            _Ativo = value
        End Set
    End Property

    Public Property CodTptran() As Integer?
        Get
            Return _CodTptran
        End Get
        Set(ByVal value As Integer?)
            _CodTptran = value
        End Set
    End Property

    ''' <param name="Nome">NN: 0, UK, Tam: 30</param>
    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal value As String)
            ' A value longer than 30 characters throws before assignment, so the field keeps its
            ' previous value; exactly 30 is accepted.
            If value.Length > 30 Then
                Throw New System.ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmTiposTransportesColNOME"), "30", value))
            Else
                _Nome = value
            End If
        End Set
    End Property

    ''' <param name="Tstamp">TS</param>
    Public Property Tstamp() As Integer?
        Get
            Return _Tstamp
        End Get
        Set(ByVal value As Integer?)
            _Tstamp = value
        End Set
    End Property

#End Region

#Region "Construtores e Métodos de Inicialização"

    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Resets the record fields to unset; _Nome becomes an empty string so Salva's required check
    ''' rejects it, and the database choice is kept.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Ativo = Nothing
        _CodTptran = Nothing
        _Nome = String.Empty
        _Tstamp = Nothing
    End Sub

#End Region

#Region "Carrega"

    ''' <summary>
    ''' Fills this instance from the record with the given key and returns the Boolean from
    ''' DBTipoTransporte; Salva uses it to read the stored state.
    ''' </summary>
    Public Function Carrega(ByVal CodTptran As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBTipoTransporte.Carrega(Me, CodTptran, Trans)
    End Function

    Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBTipoTransporte.CarregaAK1(Me, FiltroNome, Trans)
    End Function

    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroTipoTransporte, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        ' Same as the exception variant with no exception list, but it forwards UseDB, which
        ' CarregaListaAK1Excecao below does not.
        DBTipoTransporte.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
    End Sub
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroTipoTransporte, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBTipoTransporte.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK1Cache(ByVal oList As Object, ByVal Filtro As FiltroTipoTransporte, Optional ByVal UseDB As eDatabases = eDatabases.Producao)

        ' Precisamos manter um lista de cache PARA CADA BANCO
        ' Se não sempre que trocar de banco no UseDB, ele retornará o dado do último banco carregado anteriormente
        Static dicCache As System.Collections.Generic.Dictionary(Of eDatabases, System.Collections.Generic.List(Of CacheListItemInfo)) = New Generic.Dictionary(Of eDatabases, System.Collections.Generic.List(Of CacheListItemInfo))
        ' Sincroniza o acesso
        Static oAlocaEstrutSync As New Object

        Try

            ' One lock guards the static dictionary and every cached entry, so concurrent callers
            ' build and read lists one at a time.
            SyncLock oAlocaEstrutSync

                Dim oInfo As CacheInfoDados
                Dim dtAgora As System.DateTime
                Dim oItem As CacheListItemInfo = Nothing

                ' Se aqui já trazemos a data atual do banco para evitar 2 round-trips na base de dados
                dtAgora = BOMisc.DataHoraAtual(Nothing, Nothing)

                ' Verifica se precisamos atualizar a lista 
                Dim nIndex As Integer = 0
                Dim listItens As List(Of CacheListItemInfo)

                ' A database seen for the first time gets a fresh list, stored in dicCache only
                ' after oList is filled, so a failure leaves no entry behind.
                If dicCache.ContainsKey(UseDB) Then
                    listItens = dicCache(UseDB)
                Else
                    listItens = New List(Of CacheListItemInfo)
                End If

                ' Procurando na lista de cache, por um que possua mesmo filtro
                While nIndex < listItens.Count AndAlso oItem Is Nothing
                    ' An entry matches when both filters are Nothing, or when the stored filter's
                    ' EhIgual accepts the requested one; the loop stops at the first match.
                    If listItens(nIndex).Filtro Is Nothing AndAlso Filtro Is Nothing Then
                        oItem = listItens(nIndex)
                    ElseIf listItens(nIndex).Filtro IsNot Nothing AndAlso DirectCast(listItens(nIndex).Filtro, FiltroTipoTransporte).EhIgual(Filtro) Then
                        oItem = listItens(nIndex)
                    End If
                    nIndex = nIndex + 1
                End While

                ' Se não encontrado, cria um item até então vazio
                ' para que assim seja feita sua inicialização 
                If oItem Is Nothing Then
                    oItem = New CacheListItemInfo
                    ' The filter is cloned so that later changes to the caller's object do not
                    ' alter the cache key.
                    If Filtro IsNot Nothing Then oItem.Filtro = Filtro.Clone
                    listItens.Add(oItem)
                End If

                ' Example: with the last check at second 0, a call 899 seconds later is not over
                ' 900, so cached items are returned; at 901 the database is asked again.
                If oItem.oaItems Is Nothing OrElse dtAgora.Subtract(oItem.dtUltimaChecagem).TotalSeconds > cCacheListaTempoMinimoRefresh Then

                    ' The check time is updated before querying, so even when nothing changed, the
                    ' next query waits another 900 seconds.
                    oItem.dtUltimaChecagem = dtAgora

                    ' Obtendo a informação da base de dados
                    DBTipoTransporte.InfoDados(oInfo, Filtro, Nothing, UseDB)

                    ' Verifica se necessário atualização
                    If oItem.oaItems Is Nothing OrElse BOMisc.Mudou(oInfo.nMaxTS, oItem.nMaxTS) OrElse BOMisc.Mudou(oInfo.nConta, oItem.oaItems.Length) Then

                        ' The list reloads when there are no items yet, or when BOMisc.Mudou flags
                        ' the maximum timestamp or the row count against the cached array length.
                        ' The full list is loaded into a throwaway TComboBox and its items are
                        ' copied into an array.
                        Dim aListaItens As New ArrayList
                        Dim oItemIt As New SyleNia.ListItem
                        Dim lstTemp As New SyleNia.TComboBox

                        DBTipoTransporte.CarregaListaAK1Excecao(lstTemp, Filtro, Nothing, 0, Nothing, UseDB)

                        For Each oItemIt In lstTemp.Items
                            aListaItens.Add(oItemIt)
                        Next

                        oItem.oaItems = DirectCast(aListaItens.ToArray(GetType(SyleNia.ListItem)), SyleNia.ListItem())
                        oItem.nMaxTS = oInfo.nMaxTS
                        oItem.dtUltimaChecagem = dtAgora

                    End If

                End If

                ' Alocando itens da lista
                oList.Items.Clear()
                ' The caller's list is cleared and refilled with the same cached ListItem
                ' instances on every call.
                oList.Items.AddRange(oItem.oaItems)

                If Not dicCache.ContainsKey(UseDB) Then dicCache.Add(UseDB, listItens)

            End SyncLock

        Catch ex As Exception
            ' Any failure, including one from the database layer, is rethrown with the original as
            ' the inner exception.
            Throw New System.ApplicationException("Erro ao carregar o cache da lista de tipos de transporte.", ex)
        End Try

    End Sub

#End Region

#Region "Lista e Array"

    Public Shared Function CarregaArray(ByVal Filtro As FiltroTipoTransporte, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOTipoTransporte()
        Return DBTipoTransporte.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function

#End Region

#Region "Salva"

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)

        ' Nome and Ativo are required; an unset Ativo is rejected here, before the deactivation
        ' check reads Ativo.Value.
        If _Nome = String.Empty Then Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmTiposTransportesColNOME")))
        If Not _Ativo.HasValue Then Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmTiposTransportesColATIVO")))

        ' When a saved record is being deactivated, the stored version is loaded. The save is
        ' refused only if that version is active and some FatoCausador row refers to this type, so
        ' a record already stored as inactive saves regardless of dependents.
        If Me.CodTptran.HasValue AndAlso Not Me.Ativo.Value Then
            Dim BOAtual As New BOTipoTransporte
            If BOAtual.Carrega(Me.CodTptran.Value, Trans) Then
                If BOAtual.Ativo.GetValueOrDefault(False) Then
                    If BOFatoCausador.CarregaLista(New FiltroFatoCausador With {.CodTipoTransporte = Me.CodTptran}, , Trans).Count > 0 Then
                        Throw New ApplicationException(String.Format(ML.Valor("WErroInativoDependencia"), ML.Valor("TipoTransporteSingular")))
                    End If
                End If
            End If
        End If
        DBTipoTransporte.Salva(Me, Trans)

    End Sub

#End Region

#Region "Remove"


    Public Sub Remove(Optional ByVal Trans As Object = Nothing)

        ' Both the key and the timestamp must be set, so only a loaded or saved record can be
        ' removed.
        If Not Me.CodTptran.HasValue Then Throw New System.ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabTIPOS_TRANSPORTESingular").ToLower))
        If Not Me.Tstamp.HasValue Then Throw New System.ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabTIPOS_TRANSPORTESingular").ToLower))

        ' Remove o próprio objeto
        DBTipoTransporte.Remove(Me, Trans)

    End Sub

#End Region

End Class
