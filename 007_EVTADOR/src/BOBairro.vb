' Holds one neighbourhood record in nullable fields, checks lengths and required values locally,
' and hands every load, save, remove and list query to DBBairro. For single-record work it passes
' itself to DBBairro to be filled or written. The related BOCidade is built lazily by Cidade and
' is cleared after Carrega, so it follows the freshly loaded city code. A shared static DataTable,
' filled under a lock, answers code lookups on the UF, CIDADE and NOME columns without a query per
' call.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports TeldeRex


<Serializable()> _
Public Class BOBairro

#Region "Atributos"
	''' <summary>
	''' Database selector copied onto every BOCidade that Cidade creates or reloads; ZeraObjeto
	''' leaves it untouched.
	''' </summary>
	Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
	Protected Friend _Ativo As Nullable(Of Boolean)
	Protected Friend _CodBairro As Nullable(Of Integer)
	Protected Friend _CodCidade As Nullable(Of Integer)
	''' <summary>
	''' Cached city object behind Cidade; Nothing means it is rebuilt on the next read.
	''' </summary>
	Protected Friend _refCodCidade As BOCidade
	Protected Friend _Nome As String
	Protected Friend _Tstamp As Nullable(Of Integer)
	Protected Friend _CodRegiao As Nullable(Of Integer)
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

	Public Property Ativo() As Nullable(Of Boolean)
		Get
			Return _Ativo
		End Get
		Set(ByVal Value As Nullable(Of Boolean))
			_Ativo = Value
		End Set
	End Property

	Public Property CodBairro() As Nullable(Of Integer)
		Get
			Return _CodBairro
		End Get
		Set(ByVal Value As Nullable(Of Integer))
			_CodBairro = Value
		End Set
	End Property

	Public Property CodCidade() As Nullable(Of Integer)
		Get
			Return _CodCidade
		End Get
		Set(ByVal Value As Nullable(Of Integer))
			_CodCidade = Value
		End Set
	End Property

	''' <summary>
	''' Returns the city for _CodCidade and reloads only when needed: nothing is cached, either code
	''' is missing, or the codes differ. For example, with _CodCidade = 5 and a cached city whose
	''' CodCidade is 3, the getter calls Carrega(5) on the same object. When _CodCidade has no
	''' value, the getter returns a new, unloaded BOCidade rather than Nothing.
	''' </summary>
	Public ReadOnly Property Cidade() As BOCidade
		Get
			Dim bRecarrega As Boolean = False
			If _refCodCidade Is Nothing Then
				_refCodCidade = New BOCidade()
				_refCodCidade.CurrentDB = _DefaultDB
				bRecarrega = True
			End If
			If Not bRecarrega And Not _CodCidade.HasValue Then bRecarrega = True
			If Not bRecarrega And Not _refCodCidade.CodCidade.HasValue Then bRecarrega = True
			If Not bRecarrega Then
				If _refCodCidade.CodCidade.Value <> _CodCidade.Value Then bRecarrega = True
			End If
			If bRecarrega Then
				If Not _CodCidade.HasValue Then
					_refCodCidade = New BOCidade()
					_refCodCidade.CurrentDB = _DefaultDB
				Else
					_refCodCidade.CurrentDB = _DefaultDB
					_refCodCidade.Carrega(_CodCidade.Value, Nothing)
				End If
			End If
			Return _refCodCidade
		End Get
	End Property

	Public Property Nome() As String
		Get
			Return _Nome
		End Get
		Set(ByVal Value As String)
			' Passing Nothing fails at Value.Length. A 51-character name raises
			' ApplicationException, while a 50-character name is accepted.
			If Value.Length > 50 Then
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmBairrosColNOME"), "50", Value))
			End If
			_Nome = Value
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

	Public Property CodRegiao() As Nullable(Of Integer)
		Get
			Return _CodRegiao
		End Get
		Set(ByVal Value As Nullable(Of Integer))
			_CodRegiao = Value
		End Set
	End Property
#End Region

#Region "Métodos Públicos"
	''' <summary>
	''' Clears every record field but leaves CurrentDB. The name becomes String.Empty, which Salva
	''' treats as missing.
	''' </summary>
	Protected Sub ZeraObjeto()
		_Ativo = Nothing
		_CodBairro = Nothing
		_CodCidade = Nothing
		_refCodCidade = Nothing
		_Nome = String.Empty
		_Tstamp = Nothing
		_CodRegiao = Nothing
	End Sub

	Public Function Carrega(ByVal CodBairro As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Carrega = DBBairro.Carrega(Me, CodBairro, Trans)
		' Dropping the cached city makes the next Cidade read rebuild it from the city code just
		' loaded.
		_refCodCidade = Nothing
	End Function

	Public Overloads Shared Function CarregaDT(ByVal Filtro As FiltroBairro, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
		CarregaDT = DBBairro.CarregaDT(Filtro, nMaxReg, Trans)
	End Function

	Public Function CarregaAK1(ByVal CodCidade As Nullable(Of Integer), ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
		Return DBBairro.CarregaAK1(Me, CodCidade, FiltroNome, Trans)
	End Function

	Public Function CarregaAK1_2(ByVal NomeCidade As String, ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
		Return DBBairro.CarregaAK1_2(Me, NomeCidade, FiltroNome, Trans)
	End Function

	Public Overloads Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroBairro, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		DBBairro.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
	End Sub

	Public Overloads Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroBairro, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		DBBairro.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
	End Sub

	Public Overloads Shared Function CarregaArray(ByVal Filtro As FiltroBairro, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOBairro()
		CarregaArray = DBBairro.CarregaArray(Filtro, nMaxReg, Trans)
	End Function

	Public Sub Salva(Optional ByVal Trans As Object = Nothing)
		' Ativo, CodCidade and Nome are the only fields checked here; the first missing one stops
		' the save before DBBairro is called.
		If Not _Ativo.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmBairrosColATIVO")))
		End If
		If Not _CodCidade.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmBairrosColCOD_CIDADE")))
		End If
		' In Visual Basic a Nothing string equals String.Empty, so an unset name is also rejected.
		If _Nome = String.Empty Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmBairrosColNOME")))
		End If
		DBBairro.Salva(Me, Trans)
	End Sub

	Public Sub Remove(Optional ByVal Trans As Object = Nothing)
		' Both the code and Tstamp must be set before a removal, and each check raises the same
		' message.
		If Not _CodBairro.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabBAIRROSSingular").ToLower))
		End If
		If Not _Tstamp.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabBAIRROSSingular").ToLower))
		End If
		DBBairro.Remove(Me, Trans)
	End Sub

	''' <summary>
	''' Returns a neighbourhood code from a table kept in static locals, and the lock serialises the
	''' load and every lookup. The table is fetched only while it has no rows, so once filled it is
	''' never refreshed, while an empty result is fetched again on each call. A Nothing filter
	''' returns -1 after the load. Any failure is rewrapped as ApplicationException, with the
	''' original as the inner exception.
	''' </summary>
	Public Overloads Shared Function CarregaCodBairroCache(ByVal Filtro As FiltroBairro, Optional ByVal Trans As Object = Nothing) As Nullable(Of Integer)
		Static _DTCABairro As New DataTable()
		Static ListLock As New Object
		Try
			SyncLock ListLock
				If _DTCABairro.Rows.Count = 0 Then
					_DTCABairro = DBBairro.CarregaCache(Nothing)
				End If
				If Filtro IsNot Nothing Then
					Return ExisteBairro(Filtro, _DTCABairro)
				Else
					Return -1
				End If
			End SyncLock
		Catch ex As Exception
			Throw New ApplicationException("Erro ao carregar o cache da lista de bairros.", ex)
		End Try
	End Function

	''' <summary>
	''' First looks for an exact UF, CIDADE and NOME match. Failing that, it returns the code of the
	''' first row with the same UF and city, and returns -1 only when there is no such row. For
	''' example, a name absent from a city whose first row has COD_BAIRRO 7 yields 7.
	''' </summary>
	Private Shared Function ExisteBairro(ByVal Filtro As FiltroBairro, ByRef dtBairros As DataTable) As Integer
		Dim intCodBairro As Integer = -1
		Dim dtRow As DataRow
		For Each dtRow In dtBairros.Rows
			If dtRow("UF") = Filtro.UF AndAlso dtRow("CIDADE") = Filtro.NomeCidade AndAlso dtRow("NOME") = Filtro.Nome Then
				intCodBairro = dtRow("COD_BAIRRO").ToString
				Return intCodBairro
			End If
		Next
		For Each dtRow In dtBairros.Rows
			'Verifica se existe um bairro na cidade.
			If dtRow("UF") = Filtro.UF AndAlso dtRow("CIDADE") = Filtro.NomeCidade Then
				intCodBairro = dtRow("COD_BAIRRO").ToString
				Return intCodBairro
			End If
		Next
		Return intCodBairro
	End Function
#End Region
End Class
