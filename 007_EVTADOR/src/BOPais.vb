' Holds one country record as nullable fields and hands all database work to DBPais, passing
' itself and an optional transaction object through. CurrentDB selects the target database and
' defaults to Producao. Loading fills this instance and returns a success flag, while the shared
' list methods fill a caller-supplied list. Saving requires Ativo and a non-empty Nome, and
' removal requires both CodPais and Tstamp.
Imports TeldeRex

<Serializable()> _
Public Class BOPais

	Protected Friend _DefaultDB As eDatabases = Global.EVTADOR.eDatabases.Producao

	Public Property CurrentDB() As eDatabases
		Get
			Return _DefaultDB
		End Get
		Set(ByVal value As eDatabases)
			_DefaultDB = value
		End Set
	End Property

	''' <summary>
	''' Nullable so that "not set" stays distinct from False, which lets Salva reject an unset
	''' value.
	''' </summary>
	Protected Friend _Ativo As Nullable(Of Boolean)
	Public Property Ativo() As Nullable(Of Boolean)
		Get
			Return _Ativo
		End Get
		Set(ByVal Value As Nullable(Of Boolean))
			_Ativo = Value
		End Set
	End Property

	Protected Friend _CodPais As Nullable(Of Integer)
	Public Property CodPais() As Nullable(Of Integer)
		Get
			Return _CodPais
		End Get
		Set(ByVal Value As Nullable(Of Integer))
			_CodPais = Value
		End Set
	End Property

	Protected Friend _Nome As String
	Public Property Nome() As String
		Get
			Return _Nome
		End Get
		Set(ByVal Value As String)
			' A name longer than 40 characters throws before assignment, so the old value is kept;
			' for example, 41 characters fail and 40 pass.
			If Value.Length > 40 Then
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmPaisesColNOME"), "40", Value))
			End If
			_Nome = Value
		End Set
	End Property

	Protected Friend _Tstamp As Nullable(Of Integer)
	Public Property Tstamp() As Nullable(Of Integer)
		Get
			Return _Tstamp
		End Get
		Set(ByVal Value As Nullable(Of Integer))
			_Tstamp = Value
		End Set
	End Property

	''' <summary>
	''' Nome is reset to String.Empty, which Salva treats as missing.
	''' </summary>
	Protected Sub ZeraObjeto()
		_Ativo = Nothing
		_CodPais = Nothing
		_Nome = String.Empty
		_Tstamp = Nothing
	End Sub

	Public Function Carrega(ByVal CodPais As Integer, _
	Optional ByVal Trans As Object = Nothing) As Boolean
		Carrega = _
			DBPais.Carrega(Me, CodPais, Trans)
	End Function

	Public Function CarregaAK1(ByVal FiltroNome As String, _
		Optional ByVal Trans As Object = Nothing) As Boolean
		CarregaAK1 = _
			DBPais.CarregaAK1(Me, FiltroNome, Trans)
	End Function

	''' <summary>
	''' Same as CarregaListaAK1Excecao with no exception list; nMaxReg defaults to 0.
	''' </summary>
	Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroPais, _
	Optional ByVal nMaxReg As Integer = 0, _
	Optional ByVal Trans As Object = Nothing)
		DBPais.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
	End Sub

	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroPais, ByVal oExceptionList As Object, _
	Optional ByVal nMaxReg As Integer = 0, _
	Optional ByVal Trans As Object = Nothing)
		DBPais.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
	End Sub


	Public Sub Salva(Optional ByVal Trans As Object = Nothing)
		If Not _Ativo.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmPaisesColATIVO")))
		End If
		' In VB, a Nothing string also equals String.Empty here, so an unassigned name is rejected
		' as well.
		If _Nome = String.Empty Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmPaisesColNOME")))
		End If
		DBPais.Salva(Me, Trans)
	End Sub


	''' <summary>
	''' Both the key and the timestamp must be present, and either one missing gives the same
	''' message.
	''' </summary>
	Public Sub Remove(Optional ByVal Trans As Object = Nothing)
		If Not _CodPais.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), _
				ML.Valor("TabPAISESSingular").ToLower))
		End If
		If Not _Tstamp.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), _
				ML.Valor("TabPAISESSingular").ToLower))
		End If

		DBPais.Remove(Me, Trans)
	End Sub

End Class
