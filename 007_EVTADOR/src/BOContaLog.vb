Option Strict Off
Option Explicit On

Imports SAPHPBO
Imports EVTADOR.Misc


''' <summary>
''' Business objects para acesso da tabela CONTALOG
''' </summary>
Public Class BOContaLog

#Region "Propriedades"

	''' <summary>
	''' Database used by this object unless CurrentDB is set; it defaults to the data warehouse.
	''' </summary>
	Protected Friend _DefaultDB As eDatabases = eDatabases.DataWarehouse
	Public Property CurrentDB() As eDatabases
		Get
			Return _DefaultDB
		End Get
		Set(value As eDatabases)
			_DefaultDB = value
		End Set
	End Property

	Protected Friend _Acao As Nullable(Of Int32)
	Public Property Acao() As Nullable(Of Int32)
		Get
			Return _Acao
		End Get
		Set(value As Nullable(Of Int32))
			_Acao = value
		End Set
	End Property

	Protected Friend _CodConta As Nullable(Of Int32)
	Public Property CodConta() As Nullable(Of Int32)
		Get
			Return _CodConta
		End Get
		Set(value As Nullable(Of Int32))
			_CodConta = value
		End Set
	End Property

	Protected Friend _refCodConta As BOConta
	''' <summary>
	''' Loaded on demand. The cached account is reused only while its CodConta equals this log's
	''' CodConta; otherwise it is reloaded. With no CodConta, a new empty BOConta is returned on
	''' every read.
	''' </summary>
	Public ReadOnly Property Conta() As BOConta
		Get
			Dim Carrega As Boolean = False
			If _refCodConta Is Nothing Then
				_refCodConta = New BOConta()
				Carrega = True
			End If
			If (Not Carrega) And Not _CodConta.HasValue Then
				Carrega = True
			End If
			If (Not Carrega) And Not _refCodConta.CodConta.HasValue Then
				Carrega = True
			End If
			If Not Carrega Then
				If _refCodConta.CodConta.Value <> _CodConta.Value Then Carrega = True
			End If
			If Carrega Then
				If Not _CodConta.HasValue Then
					_refCodConta = New BOConta()
				Else
					_refCodConta.Carrega(_CodConta)
				End If
			End If
			Return _refCodConta
		End Get
	End Property

	Protected Friend _CodContaLog As Nullable(Of Int32)
	Public Property CodContaLog() As Nullable(Of Int32)
		Get
			Return _CodContaLog
		End Get
		Set(value As Nullable(Of Int32))
			_CodContaLog = value
		End Set
	End Property

	Protected Friend _CodUsuario As Nullable(Of Int32)
	Public Property CodUsuario() As Nullable(Of Int32)
		Get
			Return _CodUsuario
		End Get
		Set(value As Nullable(Of Int32))
			_CodUsuario = value
		End Set
	End Property

	Protected Friend _refCodUsuario As BOUsuario
	''' <summary>
	''' Same rule as Conta, keyed by CodUsuario. With no CodUsuario, a new empty BOUsuario is
	''' returned on every read.
	''' </summary>
	Public ReadOnly Property Usuario() As BOUsuario
		Get
			Dim Carrega As Boolean = False
			If _refCodUsuario Is Nothing Then
				_refCodUsuario = New BOUsuario()
				Carrega = True
			End If
			If (Not Carrega) And Not _CodUsuario.HasValue Then
				Carrega = True
			End If
			If (Not Carrega) And Not _refCodUsuario.CodUsuario.HasValue Then
				Carrega = True
			End If
			If Not Carrega Then
				If _refCodUsuario.CodUsuario.Value <> _CodUsuario.Value Then Carrega = True
			End If
			If Carrega Then
				If Not _CodUsuario.HasValue Then
					_refCodUsuario = New BOUsuario()
				Else
					_refCodUsuario.Carrega(_CodUsuario)
				End If
			End If
			Return _refCodUsuario
		End Get
	End Property

	Protected Friend _Data As Nullable(Of DateTime)
	Public Property Data() As Nullable(Of DateTime)
		Get
			Return _Data
		End Get
		Set(value As Nullable(Of DateTime))
			_Data = value
		End Set
	End Property

#End Region


#Region "Métodos Construtores"
	''' <summary>
	''' Clears every field and cached reference. Unlike BOContaItem, there is no snapshot or log
	''' reference to reset.
	''' </summary>
	Protected Sub ZeraObjeto()
		_Acao = Nothing
		_CodConta = Nothing
		_refCodConta = Nothing
		_CodContaLog = Nothing
		_CodUsuario = Nothing
		_refCodUsuario = Nothing
		_Data = Nothing
	End Sub
#End Region


#Region "Métodos Públicos"
	''' <summary>
	''' Carrega as informações de uma contalog
	''' </summary>
	''' <param name="CodContaLog">Pk</param>
	''' <returns>Verdadeiro se encontrar o objeto</returns>
	Public Function Carrega(ByVal CodContaLog As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim ret As Boolean
		ret = DBContaLog.Carrega(Me, CodContaLog, Trans)

		' Drop the cached references so the lazy getters load them for the record just read.
		_refCodConta = Nothing
		_refCodUsuario = Nothing

		Return ret
	End Function


	''' <summary>
	''' Carrega as informações de uma contalog
	''' </summary>
	''' <param name="CodConta">Informar a Conta</param>
	''' <param name="CodContaLog">Codigo</param>
	''' <returns>Verdadeiro se encontrar o objeto</returns>
	Public Function CarregaAK1(ByVal CodConta As Nullable(Of Int32), ByVal CodContaLog As Nullable(Of Int32), Optional ByVal Trans As Object = Nothing) As Boolean
		' Cached references are left as they are here. Conta and Usuario still reload them
		' whenever their key no longer matches.
		Return DBContaLog.CarregaAK1(Me, CodConta, CodContaLog, Trans)
	End Function


	''' <summary>
	''' Carrega uma lista de ContaLog usando o critério definido pelo filtro
	''' </summary>
	''' <param name="oList">Lista que será carregada</param>
	''' <param name="Filtro">Filtro que restringe a listagem</param>
	''' <param name="nMaxReg">Quantidade máxima de registros retornados, default=0 retorna todos</param>
	''' <param name="Trans">Transação na qual este acesso deve ocorrer, default=NULL</param>
	Public Overloads Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroContaLog, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
		' Same as CarregaListaAK1Excecao with no exception list; an nMaxReg of 0 returns all rows.
		DBContaLog.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
	End Sub

	Public Overloads Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroContaLog, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
		DBContaLog.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
	End Sub

	''' <summary>
	''' Carrega uma lista de objetos no formato de array usando um critério definido pelo filtro
	''' </summary>
	''' <param name="Filtro">Filtro que define as restrições do acesso</param>
	''' <param name="nMaxReg">Quantidade máxima de registros retornados, default=0 retorna todos</param>
	''' <param name="Trans">Transação na qual este acesso deve ocorrer, default=NULL</param>
	''' <returns>Array de BOContaLog</returns>
	Public Overloads Shared Function CarregaArray(ByVal Filtro As FiltroContaLog, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As BOContaLog()
		' Elements come back without a snapshot, since this class keeps no baseline and writes no
		' change log.
		Return DBContaLog.CarregaArray(Filtro, nMaxReg, Trans)
	End Function


	''' <summary>
	''' Carrega uma lista de objetos no formato de uma tabela usando um critério definido pelo filtro
	''' </summary>
	''' <param name="Filtro">Filtro que define as restrições do acesso</param>
	''' <param name="nMaxReg">Quantidade máxima de registros retornados, default=0 retorna todos</param>
	''' <param name="Trans">Transação na qual este acesso deve ocorrer, default=NULL</param>
	''' <returns>DataTable com resultado</returns>
	Public Overloads Shared Function CarregaDT(ByVal Filtro As FiltroContaLog, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As DataTable
		CarregaDT = DBContaLog.CarregaDT(Filtro, nMaxReg, Trans)
	End Function


	''' <summary>
	''' Adiciona uma contalog no cadastro
	''' </summary>
	Public Sub Salva(Optional ByVal Trans As Object = Nothing)
		' Acao, CodConta and CodUsuario are required and checked in this order, while Data is not
		' checked here. No log info is taken, unlike BOContaItem.Salva.
		If Not _Acao.HasValue Then Throw New ApplicationException("Acao: Campo obrigatório não preenchido.")
		If Not _CodConta.HasValue Then Throw New ApplicationException("Conta : Campo obrigatório não preenchido.")
		If Not _CodUsuario.HasValue Then Throw New ApplicationException("Usuario : Campo obrigatório não preenchido.")

		DBContaLog.Salva(Me, Trans)
	End Sub

	''' <summary>
	''' Remove uma contalog do cadastro
	''' </summary>
	''' <remarks>
	''' Tabelas Envolvidas: ContaLog
	''' </remarks>
	Public Sub Remove(Optional ByVal Trans As Object = Nothing)
		' Only the key is required. There is no stamp to check, unlike BOContaItem.Remove.
		If Not _CodContaLog.HasValue Then Throw New ApplicationException("Esta contalog ainda não foi salva no banco de dados para poder ser removida.")
		DBContaLog.Remove(Me, Trans)
	End Sub

#End Region

End Class
