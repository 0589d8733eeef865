' Holds one transport reason record (code, name, active flag, timestamp), validates its fields and
' hands all database work to DBMotivoTransporte. Carrega and CarregaAK1 fill the instance by code
' or by name. Salva checks the required fields and refuses to deactivate a reason that
' BOFatoCausador records still use. Remove needs both a code and a timestamp. The shared methods
' fill a list control or return an array. CarregaListaAK1Cache keeps list snapshots per database
' and per filter in locked static state, and re-reads them only when they are stale.
Option Explicit On

Imports System
Imports System.Windows.Forms
Imports TeldeRex
Imports SyleNia

<Serializable> _
Public Class BOMotivoTransporte

	' Propriedades
	Protected friend _DefaultDB As eDatabases = eDatabases.Producao
	''' <summary>
	''' The fields are nullable so that "not set or not loaded" differs from a real value. Salva and
	''' Remove test HasValue on _Ativo, _CodMotran and _Tstamp.
	''' </summary>
	Protected friend _Ativo As Boolean?
	Protected friend _CodMotran As Integer?
	Protected friend _Nome As String
	Protected friend _Tstamp As Integer?

	' Consts
	Private Const cCacheListaTempoMinimoRefresh As Integer = 900
#Region "Enumerados Internos (Inicializacao Classe)"
#End Region

#Region "Var Locais"
#End Region

#Region "Construtor"
#End Region

#Region "Property"
	''' <summary>
	''' Defaults to Producao. The shared loaders below take their own UseDB argument and do not read
	''' this property.
	''' </summary>
	Public Property CurrentDB() As eDatabases
		Get
			Return _DefaultDB
		End Get
		Set(ByVal Value As eDatabases)
			_DefaultDB = Value
		End Set
	End Property
	Public Property Ativo As Boolean?
		Get
			Return _Ativo
		End Get
		Set(value As Boolean?)
			_Ativo = value
		End Set
	End Property
	Public Property CodMotran As Integer?
		Get
			Return _CodMotran
		End Get
		Set(value As Integer?)
			_CodMotran = value
		End Set
	End Property
	Public Property Nome As String
		Get
			Return _Nome
		End Get
		Set(value As String)
			'TAMANHO
			If value.Length > 30 Then
				' A value longer than 30 characters throws before assignment and leaves _Nome
				' unchanged. For example, 31 characters fail and exactly 30 pass.
				Throw (New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmMotivosTransportesColNOME"), "30", value)))
			Else
				_Nome = value
			End If
		End Set
	End Property
	Public Property Tstamp As Integer?
		Get
			Return _Tstamp
		End Get
		Set(value As Integer?)
			_Tstamp = value
		End Set
	End Property
#End Region

#Region "Métodos Estruturais e Internos"
	''' <summary>
	''' Returns the object to an unloaded state. Nome becomes String.Empty rather than Nothing, and
	''' Salva rejects that value as missing.
	''' </summary>
	Protected Sub ZeraObjeto()
		_Ativo = Nothing
		_CodMotran = Nothing
		_Nome = String.Empty
		_Tstamp = Nothing
	End Sub
#End Region

#Region "Métodos Públicos"
	''' <summary>
	''' Fills this instance from the row with the given code. Salva uses the Boolean result to
	''' decide whether a stored row exists before its dependency check.
	''' </summary>
	Public Function Carrega(ByVal CodMotran As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Return (DBMotivoTransporte.Carrega(Me, CodMotran, Trans))
	End Function
	''' <summary>
	''' Same as Carrega, but looks the row up by name. The DB layer's result is converted to Boolean
	''' with CType.
	''' </summary>
	Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
		Return (CType(DBMotivoTransporte.CarregaAK1(Me, FiltroNome, Trans), Boolean))
	End Function
	Public Shared Sub CarregaListaAK1Recepcao(ByVal oList As Object, ByVal Filtro As FiltroMotivoTransporte, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
		DBMotivoTransporte.CarregaListaAK1Recepcao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
	End Sub
	''' <summary>
	''' Routes to the Excecao loader with no exception list. It differs from CarregaListaAK1Excecao
	''' only in letting the caller choose the database.
	''' </summary>
	Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroMotivoTransporte, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
		DBMotivoTransporte.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
	End Sub
	''' <summary>
	''' oList is late-bound and must expose Items with Clear and AddRange. Callers asking for an
	''' equal filter on the same database share one snapshot.
	''' </summary>
	Public Shared Sub CarregaListaAK1Cache(ByVal oList As Object, ByVal Filtro As FiltroMotivoTransporte, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
		' Static locals in a Shared method exist once for the type and are shared by every call
		' and thread. The SyncLock serializes lookup, refresh and list fill.
		Static dDB As Generic.Dictionary(Of eDatabases, Generic.List(Of CacheListItemInfo)) = New Generic.Dictionary(Of eDatabases, Generic.List(Of CacheListItemInfo))
		Static oSyncLock As New Object
		Dim oCacheDB As CacheListItemInfo
		Dim oRetInfo As CacheInfoDados
		Dim aCache As Generic.List(Of CacheListItemInfo)
		Dim oArray As ArrayList
		Dim dtAgora As Date
		Dim dTS As TimeSpan
		Dim nCacheIdx As Integer
		Dim objItem As ListItem
		Dim cbConsulta As TComboBox

		Try
			SyncLock oSyncLock
				oCacheDB = Nothing
				dtAgora = BOMisc.DataHoraAtual

				' se não foi inicializado ainda nada
				nCacheIdx = 0
				' A list for an unseen database is built locally and stored in dDB only after the
				' fill succeeds. An exception therefore leaves no entry for that database.
				If dDB.ContainsKey(UseDB) Then
					aCache = dDB(UseDB)
				Else
					aCache = New Generic.List(Of CacheListItemInfo)
				End If
				' Two filters match when both are Nothing or when EhIgual says so. A Nothing
				' filter never matches a non-Nothing one.
				While nCacheIdx < aCache.Count
					If aCache(nCacheIdx).Filtro Is Nothing AndAlso Filtro Is Nothing Then
						' Encontrei o item da lista
						oCacheDB = aCache(nCacheIdx)
						Exit While
					ElseIf aCache(nCacheIdx).Filtro Is Nothing Then
						' Não é este
					ElseIf Filtro Is Nothing Then
						' Não é este 
					ElseIf CType(aCache(nCacheIdx).Filtro, FiltroMotivoTransporte).EhIgual(Filtro) Then
						' Encontrei o item da lista
						oCacheDB = aCache(nCacheIdx)
						Exit While
					End If

					nCacheIdx += 1
				End While

				' A loop that finds no match leaves nCacheIdx equal to Count, so an empty entry is
				' appended. The entry stores Filtro.Clone rather than the caller's instance.
				If nCacheIdx = aCache.Count Then
					oCacheDB = New CacheListItemInfo
					If Filtro Is Nothing Then
						oCacheDB.Filtro = Nothing
					Else
						oCacheDB.Filtro = Filtro.Clone
					End If
					aCache.Add(oCacheDB)
				End If

				'se já foi verificado...
				If Not oCacheDB.oaItems Is Nothing Then
					dTS = dtAgora.Subtract(oCacheDB.dtUltimaChecagem)
					If dTS.TotalSeconds <= cCacheListaTempoMinimoRefresh Then
						GoTo Retorna
					End If
				End If
				' atualiza o momento da pesquisa
				oCacheDB.dtUltimaChecagem = dtAgora

				' Pega informações gerais do banco de dados
				DBMotivoTransporte.InfoDados(oRetInfo, Filtro, Nothing, UseDB)

				' Se não tinha registro algum ainda, ou o TS máximo ou a contagem
				' mudou, a informação está defasada, pega novamente.
				If oCacheDB.oaItems Is Nothing OrElse
			 BOMisc.Mudou(oRetInfo.nMaxTS, oCacheDB.nMaxTS) OrElse
			 BOMisc.Mudou(oRetInfo.nConta, oCacheDB.oaItems.Length) Then

					' The snapshot is rebuilt when it was never loaded or when the maximum
					' timestamp changed. It is also rebuilt when the row count differs from the
					' cached item count: InfoDados reporting 12 rows against 11 cached items
					' forces a reload.
					oArray = New ArrayList
					objItem = New ListItem
					cbConsulta = New TComboBox

					' Pega informações do banco de dados
					DBMotivoTransporte.CarregaListaAK1Excecao(cbConsulta, Filtro, Nothing, 0, Nothing, UseDB)

					' Items are read through a throwaway TComboBox and copied into an array, so
					' the snapshot does not depend on any caller's control.
					For Each objItem In cbConsulta.Items
						oArray.Add(objItem)
					Next

					' The cast to ListItem() requires every combo item to be a ListItem. Any other
					' item raises an error that is wrapped below.
					oCacheDB.oaItems = DirectCast(oArray.ToArray(GetType(ListItem)), ListItem())

					oCacheDB.nMaxTS = oRetInfo.nMaxTS
					oCacheDB.dtUltimaChecagem = dtAgora
				End If

Retorna:
				' Both the cached and the refreshed paths replace oList's contents with the
				' snapshot. The same ListItem instances go to every caller.
				oList.Items.Clear()
				oList.Items.AddRange(oCacheDB.oaItems)

				If Not dDB.ContainsKey(UseDB) Then
					dDB.Add(UseDB, aCache)
				End If
			End SyncLock
		Catch Ex As Exception
			' Every failure, including one inside the lock, is rethrown with a fixed message and
			' the original exception as InnerException.
			Throw (New ApplicationException("Erro ao carregar o cache da lista de motivos de transporte.", Ex))
		End Try
	End Sub
	''' <summary>
	''' Always reads from Producao. Items listed in oExceptionList are handled by the DB layer.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroMotivoTransporte, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		DBMotivoTransporte.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, eDatabases.Producao)
	End Sub
	Public Shared Function CarregaArray(ByVal Filtro As FiltroMotivoTransporte, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOMotivoTransporte()
		Return (DBMotivoTransporte.CarregaArray(Filtro, nMaxReg, Trans, UseDB))
	End Function
	''' <summary>
	''' Nome must be non-empty and Ativo must be set. Only after both checks does the deactivation
	''' rule run, which is why Not Ativo is safe to evaluate.
	''' </summary>
	Public Sub Salva(Optional ByVal Trans As Object = Nothing)
		'CAMPOS OBRIGATORIOS
		If _Nome = String.Empty Then
			Throw (New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmMotivosTransportesColNOME"))))
		End If

		If Not _Ativo.HasValue Then
			Throw (New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmMotivosTransportesColATIVO"))))
		End If

		'NAO PERMITE DESATIVAR TIPOS QUE ESTAO RELACIONADOS
		If CodMotran.HasValue AndAlso Not Ativo Then
			'PEGA A INFORMAÇÃO DO BD
			Dim oBODB As New BOMotivoTransporte
			' The dependency check runs only when an existing record is switched to inactive and
			' its stored row is still active. For example, deactivating code 5 while any
			' BOFatoCausador has CodMotivoTransporte 5 throws, and nothing is saved.
			If oBODB.Carrega(CodMotran, Trans) Then
				If oBODB.Ativo Then
					Dim oFiltroFatoCausador As New FiltroFatoCausador
					oFiltroFatoCausador.CodMotivoTransporte = CodMotran
					Dim oFatos As List(Of BOFatoCausador) = BOFatoCausador.CarregaLista(oFiltroFatoCausador, 0, Trans)
					If oFatos.Count > 0 Then
						Throw (New ApplicationException(String.Format(ML.Valor("WErroInativoDependencia"), ML.Valor("MotivoTransporteSingular"))))
					End If
				End If
			End If
		End If

		' Salva objeto
		DBMotivoTransporte.Salva(Me, Trans)
	End Sub
	''' <summary>
	''' Both the code and the timestamp must come from a loaded or saved record. Either one missing
	''' gives the same "not saved yet" error before any database call.
	''' </summary>
	Public Sub Remove(Optional ByVal Trans As Object = Nothing)
		If Not _CodMotran.HasValue Then
			Throw (New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabMOTIVOS_TRANSPORTESingular").ToLower)))
		End If
		If Not _Tstamp.HasValue Then
			Throw (New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabMOTIVOS_TRANSPORTESingular").ToLower)))
		End If

		DBMotivoTransporte.Remove(Me, Trans)
	End Sub
#End Region

#Region "Métodos Estáticos Internos"
#End Region

#Region "Métodos Estáticos Públicos"
#End Region

#Region "Eventos"
#End Region


#Region "Controle"

#End Region

End Class
