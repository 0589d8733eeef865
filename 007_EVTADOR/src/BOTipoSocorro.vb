' Holds one record of a self-referencing type table (code, parent code, description, four flags,
' timestamp) and hands loading, saving and removal to DBTipoSocorro. The parent record is loaded
' lazily through TipoSocorroPai, which ToString climbs to build the full path. Shared list loading
' keeps a process-wide cache per database and filter, and refreshes it only when the data has
' changed. A separate per-instance DataTable cache is filled by AtualizaCache and then queried
' through FiltraDT by CarregaNodoAK1Cache, so AtualizaCache must run first.
Imports System.Text
Imports SyleNia
Imports TeldeRex
Imports System.Windows.Forms

<System.Serializable()> Public Class BOTipoSocorro
	''' <summary>
	''' Which database CurrentDB reports; it starts as production.
	''' </summary>
	Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
	Protected Friend _CodPai As Nullable(Of Integer)
	''' <summary>
	''' Cached parent object, checked against _CodPai on every read of TipoSocorroPai.
	''' </summary>
	Protected Friend _refCodPai As BOTipoSocorro
	Protected Friend _CodTs As Nullable(Of Integer)
	Protected Friend _Descricao As String
	Protected Friend _SelecionarRegLocal As Nullable(Of Boolean)
	Protected Friend _SelecionarRegTelefone As Nullable(Of Boolean)
	Protected Friend _Tstamp As Nullable(Of Integer)
	Protected Friend _VisualizarRegLocal As Nullable(Of Boolean)
	Protected Friend _VisualizarRegTelefone As Nullable(Of Boolean)
	Protected Friend _PCNES As String

	''' <summary>
	''' Reloads the cached parent when there is none, when no parent code is set, when the cached
	''' parent has no code, or when its code differs from _CodPai. For example, with CodPai 5 and a
	''' cached parent whose CodTs is 5, no query runs; after CodPai is set to 7, the next read calls
	''' Carrega(7). Without a parent code, an empty object is returned instead of Nothing.
	''' </summary>
	Public ReadOnly Property TipoSocorroPai() As BOTipoSocorro
		Get
			Dim bReload As Boolean = False
			If _refCodPai Is Nothing Then
				_refCodPai = New BOTipoSocorro
				bReload = True
			End If
			If Not bReload And Not _CodPai.HasValue Then
				bReload = True
			End If
			If Not bReload And Not _refCodPai.CodTs.HasValue Then
				bReload = True
			End If
			If Not bReload Then
				If _refCodPai.CodTs.Value <> _CodPai.Value Then
					bReload = True
				End If
			End If
			If bReload Then
				If Not _CodPai.HasValue Then
					_refCodPai = New BOTipoSocorro
				Else
					_refCodPai.Carrega(_CodPai.Value)
				End If
			End If
			Return _refCodPai
		End Get
	End Property
	Public Property CurrentDB() As eDatabases
		Get
			Return _DefaultDB
		End Get
		Set(ByVal Value As eDatabases)
			_DefaultDB = Value
		End Set
	End Property
	Public Property CodPai() As Nullable(Of Integer)
		Get
			Return _CodPai
		End Get
		Set(ByVal Value As Nullable(Of Integer))
			_CodPai = Value
		End Set
	End Property
	Public Property CodTs() As Nullable(Of Integer)
		Get
			Return _CodTs
		End Get
		Set(ByVal Value As Nullable(Of Integer))
			_CodTs = Value
		End Set
	End Property
	Public Property Descricao() As String
		Get
			Return _Descricao
		End Get
		Set(ByVal Value As String)
			If Value.Length > 300 Then
				Throw New System.ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmTiposSocorrosColDESCRICAO"), "300", Value))
			End If
			_Descricao = Value
		End Set
	End Property
	Public Property SelecionarRegLocal() As Nullable(Of Boolean)
		Get
			Return _SelecionarRegLocal
		End Get
		Set(ByVal Value As Nullable(Of Boolean))
			_SelecionarRegLocal = Value
		End Set
	End Property
	Public Property SelecionarRegTelefone() As Nullable(Of Boolean)
		Get
			Return _SelecionarRegTelefone
		End Get
		Set(ByVal Value As Nullable(Of Boolean))
			_SelecionarRegTelefone = Value
		End Set
	End Property
	Public Property Tstamp() As Nullable(Of Integer)
		Get
			Return _Tstamp
		End Get
		Set(ByVal Value As Nullable(Of Integer))
			_Tstamp = Value
		End Set
	End Property
	Public Property VisualizarRegLocal() As Nullable(Of Boolean)
		Get
			Return _VisualizarRegLocal
		End Get
		Set(ByVal Value As Nullable(Of Boolean))
			_VisualizarRegLocal = Value
		End Set
	End Property
	Public Property VisualizarRegTelefone() As Nullable(Of Boolean)
		Get
			Return _VisualizarRegTelefone
		End Get
		Set(ByVal Value As Nullable(Of Boolean))
			_VisualizarRegTelefone = Value
		End Set
	End Property
	Public Property PCNES() As String
		Get
			Return _PCNES
		End Get
		Set(ByVal Value As String)
			If Value.Length > 100 Then
				Throw New System.ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmTiposEquipesColPCME"), "20", Value))
			End If
			_PCNES = Value
		End Set
	End Property
	''' <summary>
	''' Clears every field, the cached parent included. Descricao is left empty, so Salva rejects
	''' the object until it is filled in again.
	''' </summary>
	Protected Sub ZeraObjeto()
		_CodPai = Nothing
		_refCodPai = Nothing
		_CodTs = Nothing
		_Descricao = String.Empty
		_SelecionarRegLocal = Nothing
		_SelecionarRegTelefone = Nothing
		_Tstamp = Nothing
		_VisualizarRegLocal = Nothing
		_VisualizarRegTelefone = Nothing
		_PCNES = String.Empty
	End Sub
	''' <summary>
	''' After loading, the cached parent is dropped so that the next TipoSocorroPai read resolves it
	''' again for the new CodPai.
	''' </summary>
	Public Function Carrega(ByVal CodTs As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim bRet As Boolean = DBTipoSocorro.Carrega(Me, CodTs, Trans)
		_refCodPai = Nothing
		Return bRet
	End Function
	Public Function CarregaAK1(ByVal FiltroDescricao As String, Optional ByVal Trans As Object = Nothing) As Boolean
		Return DBTipoSocorro.CarregaAK1(Me, FiltroDescricao, Trans)
	End Function
	''' <summary>
	''' The same as CarregaListaAK1Excecao with no exception list.
	''' </summary>
	Public Overloads Shared Sub CarregaListaAK1(ByVal oList As Object, _
												ByVal Filtro As FiltroTipoSocorro, _
												Optional ByVal nMaxReg As Integer = 0, _
												Optional ByVal Trans As Object = Nothing)
		DBTipoSocorro.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
	End Sub
	Public Overloads Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
													   ByVal Filtro As FiltroTipoSocorro, _
													   ByVal oExceptionList As Object, _
													   Optional ByVal nMaxReg As Integer = 0, _
													   Optional ByVal Trans As Object = Nothing)
		DBTipoSocorro.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
	End Sub
	Public Overloads Shared Sub CarregaListaAK1ExcecaoListBox(ByVal oList As Object, _
															  ByVal Filtro As FiltroTipoSocorro, _
															  ByVal oExceptionList As Object, _
															  Optional ByVal nMaxReg As Integer = 0, _
															  Optional ByVal Trans As Object = Nothing)
		DBTipoSocorro.CarregaListaAK1ExcecaoListBox(oList, Filtro, oExceptionList, nMaxReg, Trans)
	End Sub
	Public Overloads Shared Sub CarregaNodoAK1Excecao(ByVal oList As Object, _
													  ByVal Filtro As FiltroTipoSocorro, _
													  Optional ByVal nMaxReg As Integer = 0, _
													  Optional ByVal Trans As Object = Nothing)
		DBTipoSocorro.CarregaNodoExcecao(oList, Filtro, Nothing, nMaxReg, Trans)
	End Sub

	''' <summary>
	''' Seconds that must pass before a cached list is checked against the database again.
	''' </summary>
	Private Const cCacheListaTempoMinimoRefresh As Integer = 900 '15 minutos
	''' <summary>
	''' Static locals are shared by every call in the process. Entries are keyed by database and
	''' then by filter, and access is serialised by oLock. A cached list is reused as is until more
	''' than 900 seconds pass since its last check. After that, DBTipoSocorro.InfoDados is asked for
	''' the current maximum timestamp and row count, and the list is reloaded only if Mudou reports
	''' a change in either.
	''' </summary>
	Public Shared Sub CarregaListaAK1Cache(ByVal oList As Object, ByVal Filtro As FiltroTipoSocorro, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
		Static dicCache As New Generic.Dictionary(Of eDatabases, Generic.List(Of CacheListItemInfo))
		Static oLock As New Object
		Try
			SyncLock oLock
				Dim lcLoCacheListItem As Generic.List(Of CacheListItemInfo)
				Dim loCacheListItem As CacheListItemInfo = Nothing
				Dim ldtAtual As DateTime = DataHoraAtual(Nothing, UseDB)
				Dim iCont As Integer = 0
				If dicCache.ContainsKey(UseDB) Then
					lcLoCacheListItem = dicCache(UseDB)
				Else
					lcLoCacheListItem = New Generic.List(Of CacheListItemInfo)
				End If
				' Linear search for an entry whose filter matches. Two Nothing filters count as
				' equal.
				Do While iCont < lcLoCacheListItem.Count
					If lcLoCacheListItem(iCont).Filtro Is Nothing AndAlso Filtro Is Nothing Then
						loCacheListItem = lcLoCacheListItem(iCont)
						Exit Do
					End If
					If lcLoCacheListItem(iCont).Filtro IsNot Nothing AndAlso _
					  CType(lcLoCacheListItem(iCont).Filtro, FiltroTipoSocorro).EhIgual(Filtro) _
					  Then
						loCacheListItem = lcLoCacheListItem(iCont)
						Exit Do
					End If
					iCont += 1
				Loop
				' The loop ran to the end without a match, so a new empty entry is added. The
				' filter is cloned so that later changes by the caller cannot alter the cache key.
				If iCont = lcLoCacheListItem.Count Then
					loCacheListItem = New CacheListItemInfo
					If Filtro IsNot Nothing Then
						loCacheListItem.Filtro = Filtro.Clone
					End If
					lcLoCacheListItem.Add(loCacheListItem)
				End If
				' For example, a list last checked 899 seconds ago is served from memory, and one
				' checked 901 seconds ago is checked again.
				If loCacheListItem.oaItems Is Nothing OrElse _
				  (ldtAtual.Subtract(loCacheListItem.dtUltimaChecagem).TotalSeconds > cCacheListaTempoMinimoRefresh) _
				  Then
					Dim oInfoDados As CacheInfoDados
					' The check time is recorded before the query, so an unchanged result still
					' holds off the next check for another 900 seconds.
					loCacheListItem.dtUltimaChecagem = ldtAtual
					DBTipoSocorro.InfoDados(oInfoDados, Filtro, Nothing, UseDB)
					If loCacheListItem.oaItems Is Nothing OrElse _
					  Mudou(oInfoDados.nMaxTS, loCacheListItem.nMaxTS) OrElse _
					  Mudou(oInfoDados.nConta, loCacheListItem.oaItems.Length) _
					  Then
						'Carrega
						Dim oInfoLista As New ArrayList
						Dim oInfo As New ListItem
						' The items are loaded into a temporary combo box and copied into an
						' array. That array is what each later call adds to oList.
						Dim oRef As New TComboBox
						DBTipoSocorro.CarregaListaAK1Excecao(oRef, Filtro, Nothing, 0, Nothing, UseDB)
						For Each oInfo In CType(oRef, ComboBox).Items
							oInfoLista.Add(oInfo)
						Next
						loCacheListItem.oaItems = DirectCast(oInfoLista.ToArray(GetType(ListItem)), ListItem())
						loCacheListItem.nMaxTS = oInfoDados.nMaxTS
						loCacheListItem.dtUltimaChecagem = ldtAtual
					End If
				End If
				' oList is late bound and must expose an Items collection with Clear and AddRange.
				oList.Items.Clear()
				oList.Items.AddRange(loCacheListItem.oaItems)
				' A new database's list joins the dictionary only after the items are in oList. If
				' an exception happens earlier, the list is not stored for that database. If the
				' database was already stored, a new entry whose oaItems is still Nothing is
				' reloaded on the next call.
				If Not dicCache.ContainsKey(UseDB) Then
					dicCache.Add(UseDB, lcLoCacheListItem)
				End If
			End SyncLock
		Catch ex As Exception
			' Every failure inside the lock is rethrown wrapped, with the original as the inner
			' exception.
			Throw New ApplicationException("Erro ao carregar o cache da lista de incidentes.", ex)
		End Try
	End Sub
	Public Overloads Shared Sub CarregaNodoAK1(ByVal oNodoPai As Object, ByVal CodPai As Nullable(Of Integer), Optional ByVal Local As eLocalTipoSocorro = eLocalTipoSocorro.Cadastro)
		DBTipoSocorro.CarregaNodoAK1(oNodoPai, CodPai, Local)
	End Sub
	Public Overloads Shared Function CarregaDT(ByVal Filtro As FiltroTipoSocorro, _
											   Optional ByVal nMaxReg As Integer = 0, _
											   Optional ByVal Trans As Object = Nothing, _
											   Optional ByVal UseDB As eDatabases = eDatabases.Producao) _
											  As DataTable
		Return DBTipoSocorro.CarregaDT(Filtro, nMaxReg, Trans, UseDB)
	End Function
	Public Overloads Shared Function CarregaArray(ByVal Filtro As FiltroTipoSocorro, _
												  Optional ByVal nMaxReg As Integer = 0, _
												  Optional ByVal Trans As Object = Nothing, _
												  Optional ByVal UseDB As eDatabases = eDatabases.Producao) _
												 As BOTipoSocorro()
		Return DBTipoSocorro.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
	End Function
	''' <summary>
	''' Checks the required fields in a fixed order and throws on the first one missing. An empty or
	''' Nothing description fails the first check, because VB string comparison treats Nothing as
	''' equal to an empty string.
	''' </summary>
	Public Sub Salva(Optional ByVal Trans As Object = Nothing)
		If _Descricao = String.Empty Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmTiposSocorrosColDESCRICAO")))
		End If
		If Not _SelecionarRegLocal.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmTiposSocorrosColSELECIONAR_REG_LOCAL")))
		End If
		If Not _SelecionarRegTelefone.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmTiposSocorrosColSELECIONAR_REG_TELEFONE")))
		End If
		If Not _VisualizarRegLocal.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmTiposSocorrosColVISUALIZAR_REG_LOCAL")))
		End If
		If Not _VisualizarRegTelefone.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmTiposSocorrosColVISUALIZAR_REG_TELEFONE")))
		End If
		' A record with no parent always has both selection flags stored as False, whatever was
		' set before.
		If Not _CodPai.HasValue Then
			_SelecionarRegLocal = False
			_SelecionarRegTelefone = False
		End If
		DBTipoSocorro.Salva(Me, Trans)
	End Sub
	''' <summary>
	''' Both the code and the timestamp are required, so only a record that was loaded or saved can
	''' be removed.
	''' </summary>
	Public Sub Remove(Optional ByVal Trans As Object = Nothing)
		If Not _CodTs.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabTIPOS_SOCORROSingular").ToLower))
		End If
		If Not _Tstamp.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabTIPOS_SOCORROSingular").ToLower))
		End If
		DBTipoSocorro.Remove(Me, Trans)
	End Sub
	''' <summary>
	''' Builds the path from the root down, joined by a backslash. For example, "B" whose parent is
	''' "A" gives "A\B". Each step up reads TipoSocorroPai, which can query the database. Any
	''' exception is returned as the text rather than thrown.
	''' </summary>
	Public Overrides Function ToString() As String
		Try
			Const SEPARATOR As String = Chr(92) ' Escolha 1 caracter aqui que o usuario nao possa facilmente usar na sua descricao. Ex. Pontos nao. :) 

			Dim sb As New StringBuilder
			Dim it As BOTipoSocorro = Me
			Do While Not it Is Nothing
				If sb.Length > 0 Then
					sb.Insert(0, SEPARATOR)
				End If
				sb.Insert(0, it.Descricao)

				If it.CodPai.HasValue Then
					it = it.TipoSocorroPai
				Else
					it = Nothing
				End If
			Loop
			Return sb.ToString
		Catch ex As Exception
			Return ex.Message
		End Try
	End Function
	Public Shared Function CarregaListaPais(ByRef oList As Generic.List(Of ListItem)) As Integer
		Return DBTipoSocorro.CarregaListaPais(oList)
	End Function
	Public Overloads Shared Sub CarregaListaAK1ComPai(ByVal oList As Object, ByVal Filtro As FiltroTipoSocorro, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		DBTipoSocorro.CarregaListaAK1ComPai(oList, Filtro, oExceptionList, nMaxReg, Trans)
	End Sub
	Private _Cache As DataTable
	''' <summary>
	''' Loads every record and adds a normalised copy of the description for accent-insensitive and
	''' case-insensitive matching. With no filter, the whole table becomes the cache. Otherwise, the
	''' cache keeps the matching rows plus all of their ancestors, so a tree built from it can still
	''' reach each match from the root.
	''' </summary>
	Public Sub AtualizaCache(ByVal Filtro As String)
		Dim dt As DataTable = CarregaDT(Nothing)
		Dim dr As DataRow
		dt.Columns.Add("DESCRICAO_LIMPA", GetType(System.String))
		For Each dr In dt.Rows
			dr("DESCRICAO_LIMPA") = PadronizaTexto(dr("DESCRICAO"))
		Next

		If String.IsNullOrEmpty(Filtro) Then
			_Cache = dt
			Exit Sub
		End If

		_Cache = dt.Clone

		Dim drs() As DataRow
		drs = FiltraDT(dt, New FiltroTipoSocorro() With {.Descricao = Filtro})

		' Keyed by code so that a row reached both as a match and as an ancestor is imported only
		' once.
		Dim codigos As New Generic.Dictionary(Of Integer, DataRow)
		For Each dr In drs
			If Not codigos.ContainsKey(dr("COD_TS")) Then
				codigos.Add(dr("COD_TS"), dr)
				If dr("COD_PAI") IsNot System.DBNull.Value Then
					ImportaPais(dt, codigos, New FiltroTipoSocorro With {.CodTs = dr("COD_PAI")})
				End If
			End If
		Next

		For Each dr In codigos.Values
			_Cache.ImportRow(dr)
		Next

	End Sub
	''' <summary>
	''' Upper-cases the text and then replaces each accented letter with the letter in the same
	''' position of the second string. For example, "ação" becomes "AÇÃO" and then "ACAO".
	''' </summary>
	Public Function PadronizaTexto(ByVal valor As String)
		valor = valor.ToUpper
		Dim old = "ÃÁÀÂÉÈÊÍÕÓÔÚÙÑÜÇ"
		Dim nuevo = "AAAAEEEIOOOUUNUC"

		Dim oldChar, newChar As String
		For i As Integer = 1 To Len(old)
			oldChar = Mid(old, i, 1)
			newChar = Mid(nuevo, i, 1)

			valor = valor.Replace(oldChar, newChar)
		Next

		Return valor
	End Function
	''' <summary>
	''' Walks up the parent chain, adding each ancestor row not yet in dic. The walk stops at a row
	''' with no parent or at a code already present, which also ends the recursion if the chain
	''' loops.
	''' </summary>
	Public Sub ImportaPais(ByVal dt As DataTable, ByVal dic As Dictionary(Of Integer, DataRow), ByVal Filtro As FiltroTipoSocorro)
		Dim dr As DataRow
		Dim drs() As DataRow = FiltraDT(dt, Filtro)

		For Each dr In drs
			If Not dic.ContainsKey(dr("COD_TS")) Then
				dic.Add(dr("COD_TS"), dr)
				If dr("COD_PAI") IsNot System.DBNull.Value Then
					ImportaPais(dt, dic, New FiltroTipoSocorro With {.CodTs = dr("COD_PAI")})
				End If
			End If
		Next

	End Sub
	''' <summary>
	''' Each condition is written with a leading "AND ", and the first three characters are cut
	''' before Select. For example, CodTs 5 and CodPai 2 give "COD_TS = 5 AND COD_PAI = 2". A
	''' Nothing or empty filter gives an empty expression, which returns every row. A description
	''' filter needs the DESCRICAO_LIMPA column that AtualizaCache adds.
	''' </summary>
	Public Function FiltraDT(ByVal dt As DataTable, ByVal Filtro As FiltroTipoSocorro) As DataRow()
		Dim sb As New Text.StringBuilder
		If Filtro Is Nothing Then
			Filtro = New FiltroTipoSocorro
		End If

		If Filtro.CodTs.HasValue Then
			sb.AppendFormat("AND COD_TS = {0} ", Filtro.CodTs.Value.ToString)
		End If

		If Filtro.CodPai.HasValue Then
			sb.AppendFormat("AND COD_PAI = {0} ", Filtro.CodPai.Value.ToString)
		End If

		If Filtro.CodPaiNull.HasValue AndAlso Filtro.CodPaiNull.Value Then
			sb.Append("AND COD_PAI IS NULL ")
		End If

		If Not String.IsNullOrEmpty(Filtro.Descricao) Then
			If Filtro.Descricao.Contains("%") Or Filtro.Descricao.Contains("_") Then
				' A % or _ in the text switches to LIKE. Without them the match is exact, and both
				' sides are normalised so accents and case are ignored. Single quotes are doubled
				' for the Select expression. Select takes % or * as a wildcard only at the start or the
				' end, so one between them is bracketed and matched as typed.
				sb.AppendFormat("AND DESCRICAO_LIMPA LIKE '{0}' ", System.Text.RegularExpressions.Regex.Replace(PadronizaTexto(Filtro.Descricao), "(?<=.)[%*](?=.)", "[$0]").Replace("'", "''"))
			Else
				sb.AppendFormat("AND DESCRICAO_LIMPA = '{0}' ", PadronizaTexto(Filtro.Descricao).Replace("'", "''"))
			End If
		End If

		If sb.Length > 0 Then
			Return dt.Select(sb.ToString.Substring(3))
		Else
			Return dt.Select(String.Empty)
		End If
	End Function
	''' <summary>
	''' Needs AtualizaCache to have filled _Cache. Each matching row becomes a node keyed and tagged
	''' with its code. A "..." child is added when the cache holds any row naming this one as
	''' parent, so the tree shows an expand marker and can load the real children later. After a
	''' filtered AtualizaCache, only the children kept in the cache count.
	''' </summary>
	Public Sub CarregaNodoAK1Cache(ByVal oNodoPai As Object, ByVal Filtro As FiltroTipoSocorro)
		oNodoPai.Nodes.Clear()

		Dim drs() As DataRow = FiltraDT(_Cache, Filtro)

		Dim dr As DataRow, node As Windows.Forms.TreeNode
		For Each dr In drs
			node = oNodoPai.Nodes.Add(dr("COD_TS"), dr("DESCRICAO"))
			node.Tag = dr("COD_TS")
			If FiltraDT(_Cache, New FiltroTipoSocorro With {.CodPai = dr("COD_TS")}).Length > 0 Then
				node.Nodes.Add("...")
			End If
		Next
	End Sub
End Class
