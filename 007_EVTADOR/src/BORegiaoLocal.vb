' BORegiaoLocal is one link between a bairro and a region. It loads, saves and removes that link
' through DBRegiaoLocal, and lazily caches the linked BOBairro and BORegiao, which are cleared on
' every load. SalvaListaCodBairro and SalvaListaCodRegiao make the stored links match a wanted
' list inside one transaction: they read the current codes, insert the missing ones and remove the
' extra ones, then commit or roll back as a whole. CarregaNodoRegioes builds an optional filter
' from a person before filling a tree node. CarregaListaAK1Cache fills a list control from a
' static cache, kept per database and per filter, and checks it against the database at most every
' 900 seconds.
#Region "Imports"
Imports TeldeRex
Imports SyleNia

#End Region

Public Class BORegiaoLocal

	Protected Friend _Database As eDatabases = eDatabases.Producao
	Protected Friend _CodBairro As Integer?
	Protected Friend _Bairro As BOBairro
	Protected Friend _CodRegiao As Integer?
	Protected Friend _Regiao As BORegiao
	Protected Friend _CodRegiaoLocal As Integer?
	Protected Friend _Tstamp As Integer?
	''' <summary>
	''' This is the number of seconds CarregaListaAK1Cache reuses a cached list before asking
	''' DBRegiaoLocal.InfoDados whether the data changed.
	''' </summary>
	Private Const CACHE_LISTA_TEMPO_MINIMO_REFRESH As Integer = 900


#Region "Propriedades"
	Public Property Database As eDatabases
		Get
			Database = _Database
		End Get
		Set(Value As eDatabases)
			_Database = Value
		End Set
	End Property

	Public Property CodBairro As Integer?
		Get
			CodBairro = _CodBairro
		End Get
		Set(Value As Integer?)
			_CodBairro = Value
		End Set
	End Property

	''' <summary>
	''' Uses the same lazy pattern as Regiao. It is created on first read and reloaded when
	''' BOMisc.Mudou reports that _CodBairro differs from the cached bairro's code. Without a code
	''' it returns an empty BOBairro.
	''' </summary>
	Public ReadOnly Property Bairro As BOBairro
		Get
			Dim bRecarrega As Boolean = False
			If _Bairro Is Nothing Then
				_Bairro = New BOBairro()
				_Bairro.CurrentDB = _Database
				bRecarrega = True
			End If
			If Not bRecarrega AndAlso BOMisc.Mudou(_CodBairro, _Bairro.CodBairro) Then
				bRecarrega = True
			End If
			If bRecarrega Then
				If Not _CodBairro.HasValue Then
					_Bairro = New BOBairro()
					_Bairro.CurrentDB = _Database
				Else
					_Bairro.CurrentDB = _Database
					_Bairro.Carrega(_CodBairro)
				End If
			End If
			Bairro = _Bairro
		End Get
	End Property

	Public Property CodRegiao As Integer?
		Get
			CodRegiao = _CodRegiao
		End Get
		Set(Value As Integer?)
			_CodRegiao = Value
		End Set
	End Property

	''' <summary>
	''' Sets Database on BORegiao, where BOBairro uses CurrentDB. This makes the lazy region follow
	''' this object's database, including when BORegiao.Carrega runs.
	''' </summary>
	Public ReadOnly Property Regiao As BORegiao
		Get
			Dim bRecarrega As Boolean = False
			If _Regiao Is Nothing Then
				_Regiao = New BORegiao()
				_Regiao.Database = _Database
				bRecarrega = True
			End If
			If Not bRecarrega AndAlso BOMisc.Mudou(_CodRegiao, _Regiao.CodRegiao) Then
				bRecarrega = True
			End If
			If bRecarrega Then
				If Not _CodRegiao.HasValue Then
					_Regiao = New BORegiao()
					_Regiao.Database = _Database
				Else
					_Regiao.Database = _Database
					_Regiao.Carrega(_CodRegiao)
				End If
			End If
			Regiao = _Regiao
		End Get
	End Property

	Public Property CodRegiaoLocal As Integer?
		Get
			CodRegiaoLocal = _CodRegiaoLocal
		End Get
		Set(Value As Integer?)
			_CodRegiaoLocal = Value
		End Set
	End Property

	Public Property Tstamp As Integer?
		Get
			Tstamp = _Tstamp
		End Get
		Set(Value As Integer?)
			_Tstamp = Value
		End Set
	End Property
#End Region

#Region "Métodos"
	''' <summary>
	''' Both cached objects are cleared because the loaded codes may differ from the ones they were
	''' built for.
	''' </summary>
	Public Function Carrega(codRegiaoLocal As Integer, Optional ByVal trans As Object = Nothing) As Boolean
		Carrega = DBRegiaoLocal.Carrega(Me, codRegiaoLocal, trans)
		_Bairro = Nothing
		_Regiao = Nothing
	End Function
	''' <summary>
	''' Looks up a link by its bairro and region pair. The list sync methods use it to find the link
	''' row to remove.
	''' </summary>
	Public Function CarregaAK1(codBairro As Integer?, codRegiao As Integer?, Optional ByVal trans As Object = Nothing) As Boolean
		CarregaAK1 = DBRegiaoLocal.CarregaAK1(Me, codBairro, codRegiao, trans)
		_Bairro = Nothing
		_Regiao = Nothing
	End Function
	''' <summary>
	''' Both list methods here always pass eDatabases.Producao. Only CarregaListaFKCodBairro lets
	''' the caller choose the database.
	''' </summary>
	Public Shared Function CarregaListaAK1(filtro As FiltroRegiaoLocal, Optional ByVal maxReg As Integer = Nothing, Optional ByVal trans As Object = Nothing) As List(Of ListItem)
		CarregaListaAK1 = DBRegiaoLocal.CarregaListaAK1Excecao(filtro, Nothing, maxReg, trans, eDatabases.Producao)
	End Function
	Public Shared Function CarregaListaAK1Excecao(filtro As FiltroRegiaoLocal, exceptions As List(Of Integer), Optional ByVal maxReg As Integer = Nothing, Optional ByVal trans As Object = Nothing) As List(Of ListItem)
		CarregaListaAK1Excecao = DBRegiaoLocal.CarregaListaAK1Excecao(filtro, exceptions, maxReg, trans, eDatabases.Producao)
	End Function
	Public Shared Function CarregaLista(filtro As FiltroRegiaoLocal, Optional ByVal maxReg As Integer = Nothing, Optional ByVal trans As Object = Nothing) As List(Of BORegiaoLocal)
		CarregaLista = DBRegiaoLocal.CarregaLista(filtro, maxReg, trans)
	End Function
	''' <summary>
	''' The dentro flag is passed through unchanged. Every caller shown in these files passes True.
	''' </summary>
	Public Shared Function CarregaListaFKCodBairro(codBairro As Integer, dentro As Boolean, filtro As FiltroRegiaoLocal, Optional ByVal maxReg As Integer = Nothing, Optional ByVal trans As Object = Nothing, Optional ByVal useDB As eDatabases = eDatabases.Producao) As List(Of ListItem)
		CarregaListaFKCodBairro = DBRegiaoLocal.CarregaListaFKCodBairro(codBairro, dentro, filtro, maxReg, trans, useDB)
	End Function
	Public Shared Function CarregaListaFKCodRegiao(codRegiao As Integer, dentro As Boolean, filtro As FiltroRegiaoLocal, Optional ByVal maxReg As Integer = Nothing, Optional ByVal trans As Object = Nothing) As List(Of ListItem)
		CarregaListaFKCodRegiao = DBRegiaoLocal.CarregaListaFKCodRegiao(codRegiao, dentro, filtro, maxReg, trans)
	End Function
	''' <summary>
	''' Salva a lista de regioes-locais para o bairro. Pode deixar listaRegioes = Nothing para apagar todas as regioes-locais do bairro.
	''' </summary>
	''' <param name="listaRegioes">Uma Lista de códigos de Regioes</param>
	''' <param name="codBairro">O Código do bairro RegiaoBairro a gravar a lista</param>
	Public Shared Sub SalvaListaCodBairro(listaRegioes As List(Of Integer), codBairro As Integer)
		Dim oRegiaoLocal As BORegiaoLocal
		Dim listaAtual As List(Of Integer), I As Integer
		Dim oEx As ApplicationException = Nothing
		Dim trans As Object = Nothing
		' Passing Nothing becomes an empty list, so the diff below removes every current link of
		' the bairro.
		If listaRegioes Is Nothing Then listaRegioes = New List(Of Integer)
		Try
			' If the transaction cannot be opened, the error is wrapped and thrown before any row
			' is touched.
			trans = DBControl.CriaTransacao(eDatabases.Producao)
		Catch ex As Exception
			Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabREGIOES_LOCAISSingular")), ex)
		End Try
		Try
			' The codes currently linked are read inside the same transaction with maxReg 0, and
			' each item Value is converted to Integer.
			listaAtual = CarregaListaFKCodBairro(codBairro, True, Nothing, 0, trans, eDatabases.Producao).Select(Function(x) CInt(x.Value)).ToList
			' Codes wanted but not yet linked are inserted. For example, with current {1,2} and
			' wanted {2,3}, the code saves 3, removes 1 and leaves 2 untouched.
			For Each I In listaRegioes.Where(Function(x) Not listaAtual.Contains(x))
				oRegiaoLocal = New BORegiaoLocal With {.CodBairro = codBairro, .CodRegiao = I}
				oRegiaoLocal.Salva(trans)
			Next
			' Each link that is no longer wanted is first found by its alternate key. It is
			' removed only if that load succeeds, so a row that is already gone is skipped.
			For Each I In listaAtual.Where(Function(x) Not listaRegioes.Contains(x))
				oRegiaoLocal = New BORegiaoLocal
				If oRegiaoLocal.CarregaAK1(codBairro, I, trans) Then
					oRegiaoLocal.Remove(trans)
				End If
			Next
			' The commit runs only after every insert and removal succeeds. Any exception in the
			' loop rolls back all of them.
			DBControl.FinalizaTransacao(trans, True)
		Catch ex As Exception
			' The exception is stored and thrown after the Try block, once the rollback has run.
			oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoListaM"), ML.Valor("TabREGIOES_LOCAISPlural")), ex)
			DBControl.FinalizaTransacao(trans, False)
		End Try
		If Not oEx Is Nothing Then
			Throw oEx
		End If
	End Sub
	''' <summary>
	''' Salva a lista de regioes-locais para a regiao. Pode deixar listaBairros = Nothing para apagar todas as bairros das regioes-locais da regiao.
	''' </summary>
	''' <param name="listaBairros">Uma Lista de códigos de Bairros a gravar</param>
	''' <param name="codRegiao">O Código da regiao a gravar a lista</param>
	Public Shared Sub SalvaListaCodRegiao(listaBairros As List(Of Integer), codRegiao As Integer, Optional listaRegioesLocais As List(Of BORegiaoLocal) = Nothing)
		Dim oRegiaoLocal As BORegiaoLocal
		Dim listaAtual As List(Of Integer), I As Integer
		Dim oEx As ApplicationException = Nothing
		Dim trans As System.Data.SqlClient.SqlTransaction = Nothing
		' Passing Nothing becomes an empty list, so every bairro currently linked to the region is
		' removed.
		If listaBairros Is Nothing Then listaBairros = New List(Of Integer)
		Try
			trans = DBControl.CriaTransacao(eDatabases.Producao)
		Catch ex As Exception
			Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabREGIOES_LOCAISSingular")), ex)
		End Try
		Try
			' Links passed in listaRegioesLocais are removed first, in the same transaction,
			' before the current list is read. A Nothing list makes ?.Count Nothing, so that
			' branch is skipped.
			If listaRegioesLocais?.Count > 0 Then
				For Each regiao As BORegiaoLocal In listaRegioesLocais
					regiao.Remove(trans)
				Next
			End If
			' The bairro codes currently linked to the region are read in the same transaction,
			' and this list drives the diff below.
			listaAtual = CarregaListaFKCodRegiao(codRegiao, True, Nothing, 0, trans).Select(Function(x) CInt(x.Value)).ToList
			' This mirrors SalvaListaCodBairro with the roles swapped. Missing bairros are
			' inserted for this region, and extra ones are loaded by alternate key and removed.
			For Each I In listaBairros.Where(Function(x) Not listaAtual.Contains(x))
				oRegiaoLocal = New BORegiaoLocal With {.CodBairro = I, .CodRegiao = codRegiao}
				oRegiaoLocal.Salva(trans)
			Next
			For Each I In listaAtual.Where(Function(x) Not listaBairros.Contains(x))
				oRegiaoLocal = New BORegiaoLocal
				If oRegiaoLocal.CarregaAK1(I, codRegiao, trans) Then
					oRegiaoLocal.Remove(trans)
				End If
			Next
			' Everything is committed together. A failure anywhere above rolls back the whole
			' change, including the removals of listaRegioesLocais.
			DBControl.FinalizaTransacao(trans, True)
		Catch ex As Exception
			oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoListaM"), ML.Valor("TabREGIOES_LOCAISPlural")), ex)
			DBControl.FinalizaTransacao(trans, False)
		End Try
		If Not oEx Is Nothing Then
			Throw oEx
		End If
	End Sub
	Public Sub Salva(Optional ByVal trans As Object = Nothing)
		If Not _CodBairro.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmRegioesLocaisColCOD_BAIRRO")))
		If Not _CodRegiao.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmRegioesLocaisColCOD_REGIAO")))
		DBRegiaoLocal.Salva(Me, trans)
	End Sub
	Public Sub Remove(Optional ByVal trans As Object = Nothing)
        If Not _CodRegiaoLocal.HasValue OrElse Not _Tstamp.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabREGIOES_LOCAISSingular").ToLower))
		DBRegiaoLocal.Remove(Me, trans)
	End Sub

#End Region

#Region "Métodos Estáticos"
	''' <summary>
	''' sSQLWhere stays empty unless codPessoa is given, that person loads, and the person has a
	''' CodBairro. Only then is DBRegiaoLocal.MontaFiltroRegioesPessoa called before the node is
	''' filled.
	''' </summary>
	Public Shared Sub CarregaNodoRegioes(nodoPai As Object, codPai As Integer?, nivel As Integer?, codPessoa As Integer?)
		Dim sSQLWhere As String = String.Empty
		If codPessoa.HasValue Then
			Dim pessoa As New BOPessoa
			If pessoa.Carrega(codPessoa) Then
				If pessoa.CodBairro.HasValue Then
					'Faz o strsql correto p/ carregar as Regioes
					DBRegiaoLocal.MontaFiltroRegioesPessoa(codPessoa, sSQLWhere)
				End If
			End If
		End If
		Call DBRegiaoLocal.CarregaNodoRegioes(nodoPai, codPai, nivel, sSQLWhere, codPessoa)
	End Sub

	Public Shared Sub CarregaListaAK1Cache(ByVal list As Object, filtro As FiltroRegiaoLocal, Optional useDB As eDatabases = eDatabases.Producao)
        ' These static locals persist across calls and are shared by every caller in the process.
        ' oSync makes the cache lookups and refreshes run one at a time.
        Static oaCache As New Dictionary(Of eDatabases, List(Of CacheListItemInfo))
        Static oSync As Object = New Object
        Dim infoDados As CacheInfoDados
        Try
            SyncLock oSync
                Dim oaItemGrupo As List(Of CacheListItemInfo), oItemGrupo As CacheListItemInfo = Nothing, I As Integer
                Dim dtUltimaChecagem As DateTime = BOMisc.DataHoraAtual(Nothing, Nothing)
                I = 0
                ' A group list for a new database is added to oaCache only at the end, after the
                ' list was filled. If an exception occurs first, nothing is stored for that
                ' database.
                If oaCache.ContainsKey(useDB) Then
                    oaItemGrupo = oaCache(useDB)
                Else
                    oaItemGrupo = New List(Of CacheListItemInfo)
                End If
                ' This is a linear search for an entry whose filter matches. A match means both
                ' filters are Nothing, or the stored filter's EhIgual returns True for the one
                ' passed in.
                While I < oaItemGrupo.Count
                    If (oaItemGrupo(I).Filtro Is Nothing AndAlso filtro Is Nothing) OrElse (Not oaItemGrupo(I).Filtro Is Nothing AndAlso CType(oaItemGrupo(I).Filtro, FiltroRegiaoLocal).EhIgual(filtro)) Then
                        oItemGrupo = oaItemGrupo(I)
                        Exit While
                    End If
                    I += 1
                End While
                If I = oaItemGrupo.Count Then
                    oItemGrupo = New CacheListItemInfo()
                    If Not filtro Is Nothing Then
                        oItemGrupo.Filtro = filtro.Clone()
                    End If
                    oaItemGrupo.Add(oItemGrupo)
                End If
                ' The database is checked for a new entry, or when the last check is more than 900
                ' seconds old. For example, a check at 10:00:00 with a call at 10:15:01 gives 901,
                ' so it rechecks. At exactly 900 seconds the cached items are reused.
                If oItemGrupo.oaItems Is Nothing OrElse dtUltimaChecagem.Subtract(oItemGrupo.dtUltimaChecagem).TotalSeconds > CACHE_LISTA_TEMPO_MINIMO_REFRESH Then
                    oItemGrupo.dtUltimaChecagem = dtUltimaChecagem
                    ' InfoDados supplies the maximum timestamp and a row count. The list is
                    ' reloaded only if either value differs from the cache. Otherwise only
                    ' dtUltimaChecagem advances, so the next check waits another 900 seconds.
                    DBRegiaoLocal.InfoDados(infoDados, filtro, Nothing, useDB)
                    If oItemGrupo.oaItems Is Nothing OrElse BOMisc.Mudou(infoDados.nMaxTS, oItemGrupo.nMaxTS) OrElse BOMisc.Mudou(infoDados.nConta, oItemGrupo.oaItems.Length) Then
                        oItemGrupo.oaItems = DBRegiaoLocal.CarregaListaAK1Excecao(filtro, Nothing, 0, Nothing, useDB).ToArray
                        oItemGrupo.nMaxTS = infoDados.nMaxTS
                        oItemGrupo.dtUltimaChecagem = dtUltimaChecagem
                    End If
                End If
                ' The list is late-bound, so it must expose Items with Clear and AddRange. It
                ' receives the cached array, not a new query result.
                list.Items.Clear()
                list.Items.AddRange(oItemGrupo.oaItems)
                If Not oaCache.ContainsKey(useDB) Then oaCache.Add(useDB, oaItemGrupo)
            End SyncLock
        Catch ex As Exception
            ' Every failure, whether in the lookup, the refresh or the list update, is wrapped in
            ' an ApplicationException with this fixed message.
            Throw New ApplicationException("Erro ao carregar o cache da lista de incidentes.", ex)
        End Try
    End Sub

#End Region
End Class
