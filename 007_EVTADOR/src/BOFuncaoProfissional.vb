' Business object for a professional function record: it holds the record's fields, checks name
' lengths and required values, and hands loading, saving and removal to DBFuncaoProfissional. Each
' Carrega method copies Nome and NomeCurto after loading, so Salva can refuse to rename a function
' already stored as mandatory. Rules are loaded on first access, keyed by Peso, and rewritten on
' every save of an existing record. A shared list of all functions is reloaded after each
' successful Salva and Remove. It serves lookups by code and/or short name and reloads once when a
' lookup finds nothing.
Imports SyleNia
Imports TeldeRex

Public Class BOFuncaoProfissional

#Region "Enums"

#End Region


#Region "Variables"

	''' <summary>
	''' Exposed through CurrentDB and starts at Producao for every new instance.
	''' </summary>
	Protected friend _DefaultDB As EVTADOR.eDatabases = eDatabases.Producao

	Protected friend _CodFp As Integer?
	Protected friend _Integrante As Boolean?
	Protected friend _Nome As String
	Protected friend _NomeCurto As String
	Protected friend _Obrigatorio As Boolean?
	Protected friend _Tstamp As Integer?
	Protected friend _DesabilitadoPorFaltaDeTurnosOuPessoas As Boolean

	'usado para carregar funções virtuais
	Protected friend _NomeCopy As String
	''' <summary>
	''' Set only by Carrega, CarregaAK1 and CarregaAK2, so a new object compares against Nothing,
	''' which VB string comparison treats as equal to an empty string.
	''' </summary>
	Protected friend _NomeCurtoCopy As String

	''' <summary>
	''' Keyed by each rule's Peso, so iteration runs in ascending Peso order, and two rules with the
	''' same Peso cannot coexist.
	''' </summary>
	Protected friend _Regras As Generic.SortedDictionary(Of Integer, BOEscalaRegraEntidade)


#End Region

	''' <summary>
	''' Starts as an empty list rather than Nothing, so the Is Nothing checks below do not trigger a
	''' first load; it is filled by the parameterless CarregaListaFuncaoProfissional.
	''' </summary>
	Public Shared lCacheFuncoesProfissionais As New List(Of BOFuncaoProfissional)

	Public Shared Function Valor2Texto(codfp As Object) As String


		Return DBFuncaoProfissional.Valor2Texto(codfp)
	End Function


	Public ReadOnly Property Regras As Generic.SortedDictionary(Of Integer, BOEscalaRegraEntidade)
		Get

			' Loads once per instance, only when a code exists; without a code and before any
			' load, the property returns Nothing.
			If (_Regras Is Nothing And CodFp.HasValue) Then
				Dim filtro As New FiltroEscalaRegraEntidade
				Dim reg As Integer
				Dim itens() As BOEscalaRegraEntidade
				_Regras = New Generic.SortedDictionary(Of Integer, BOEscalaRegraEntidade)

				filtro.CodFp = _CodFp
				itens = BOEscalaRegraEntidade.CarregaArray(filtro)
				For reg = 0 To itens.Length - 1
					' Add throws if two loaded rules share the same Peso.
					_Regras.Add(itens(reg).Peso, itens(reg))

				Next
			End If

			Return _Regras
		End Get
	End Property

	Public Property DesabilitadoPorFaltaDeTurnos As Boolean
		Get
			Return _DesabilitadoPorFaltaDeTurnosOuPessoas
		End Get
		Set(ByVal value As Boolean)
			_DesabilitadoPorFaltaDeTurnosOuPessoas = value
		End Set
	End Property

	Public ReadOnly Property PossuiNomenclaturaDiferente As Boolean?
		Get
			' True when either name differs from the copy taken at load, e.g. Nome loaded as
			' "Enfermeiro" and then set to "Enf" gives True; the result always has a value despite
			' the nullable type.
			Return Nome <> _NomeCopy OrElse NomeCurto <> _NomeCurtoCopy
		End Get
	End Property

	Public Property CurrentDB() As EVTADOR.eDatabases
		Get
			Return _DefaultDB
		End Get
		Set(ByVal value As EVTADOR.eDatabases)
			_DefaultDB = value
		End Set
	End Property

	Public Property CodFp() As Integer?
		Get
			Return _CodFp
		End Get
		Set(ByVal Value As Integer?)
			_CodFp = Value
		End Set
	End Property

	Public Property Integrante() As Boolean?
		Get
			Return _Integrante
		End Get
		Set(ByVal Value As Boolean?)
			_Integrante = Value
		End Set
	End Property

	Public Property Nome() As String
		Get
			Return _Nome
		End Get
		Set(ByVal Value As String)
			' Rejects strings longer than 100 characters with a localized message built from the
			' column caption, the limit and the rejected value.
			If Value.Length > 100 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmFuncoesProfissionaisColNOME"), "100", Value))

			_Nome = Value
		End Set
	End Property

	Public Property NomeCurto() As String
		Get
			Return _NomeCurto
		End Get
		Set(ByVal Value As String)
			' Same check as Nome, with a 15-character limit.
			If Value.Length > 15 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmFuncoesProfissionaisColNOME_CURTO"), "15", Value))

			_NomeCurto = Value
		End Set
	End Property

	Public Property Obrigatorio() As Boolean?
		Get
			Return _Obrigatorio
		End Get
		Set(ByVal Value As Boolean?)
			_Obrigatorio = Value
		End Set
	End Property

	Public Property Tstamp() As Integer?
		Get
			Return _Tstamp
		End Get
		Set(ByVal Value As Integer?)
			_Tstamp = Value
		End Set
	End Property


	''' <summary>
	''' Resets only the persisted fields; the name copies, _Regras and _DefaultDB keep their values.
	''' </summary>
	Protected Sub ZeraObjeto()
		_CodFp = Nothing
		_Integrante = Nothing
		_Nome = String.Empty
		_NomeCurto = String.Empty
		_Obrigatorio = Nothing
		_Tstamp = Nothing

	End Sub

#Region "Carrega"
	'Carrega um array de objetos
	Public Shared Function CarregaArray(ByVal Filtro As FiltroFuncaoProfissional, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOFuncaoProfissional()
		Return DBFuncaoProfissional.CarregaArray(Filtro, nMaxReg, Trans)
	End Function
	'carrega o objeto usando a Primary Key
	Public Function Carrega(ByVal CodFp As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		' The name copies are taken whatever Carrega returns, so after a failed load they hold the
		' object's current names.
		Carrega = DBFuncaoProfissional.Carrega(Me, CodFp, Trans)
		_NomeCopy = Nome
		_NomeCurtoCopy = NomeCurto
	End Function
	Public Overrides Function ToString() As String
		Return Nome
	End Function
	'Carrega o objeto usando a chave de acesso secundaria 1
	Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As Boolean
		' Same snapshot as Carrega, but the record is located by Nome.
		CarregaAK1 = DBFuncaoProfissional.CarregaAK1(Me, FiltroNome, Trans)
		_NomeCopy = Nome
		_NomeCurtoCopy = NomeCurto
	End Function
	'Carrega o objeto usando a chave de acesso secundaria 2
	Public Function CarregaAK2(ByVal FiltroNomeCurto As String, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As Boolean
		CarregaAK2 = DBFuncaoProfissional.CarregaAK2(Me, FiltroNomeCurto, Trans)
		_NomeCopy = Nome
		_NomeCurtoCopy = NomeCurto
	End Function

	'Carrega a lista informada através da chave de acesso secundaria 1
	Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroFuncaoProfissional, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
		' The plain variants call the Excecao routine with Nothing as the exception list.
		DBFuncaoProfissional.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
	End Sub
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroFuncaoProfissional, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
		DBFuncaoProfissional.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, UseDB)
	End Sub
	'Carrega a lista informada através da chave de acesso secundaria 2
	Public Shared Sub CarregaListaAK2(ByVal oList As Object, ByVal Filtro As FiltroFuncaoProfissional, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
		DBFuncaoProfissional.CarregaListaAK2Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
	End Sub
	Public Shared Sub CarregaListaAK2Excecao(ByVal oList As Object, ByVal Filtro As FiltroFuncaoProfissional, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
		DBFuncaoProfissional.CarregaListaAK2Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, UseDB)
	End Sub

#End Region
#Region "Persistencia"
	Public Sub Salva(Optional ByVal Trans As Object = Nothing)
		' VB's = treats Nothing as equal to String.Empty, so a name that was never set also fails
		' here.
		If _Nome = String.Empty Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmFuncoesProfissionaisColNOME")))
		If _NomeCurto = String.Empty Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmFuncoesProfissionaisColNOME_CURTO")))

		Dim bInseriu As Boolean
		Dim bFuncaoObrigatoriaSalva As Boolean?

		' True only for an already stored record whose Obrigatorio is True; a new record, or one
		' with Obrigatorio Nothing or False, gives False.
		bFuncaoObrigatoriaSalva = CodFp.HasValue AndAlso (If(Obrigatorio, False))
		If bFuncaoObrigatoriaSalva Then
			If PossuiNomenclaturaDiferente Then
				Throw New ApplicationException("Esta função é obrigatória no sistema e não pode ser alterada")
			End If
		End If
		' So Salva never stores a new record as mandatory, and it turns an unset flag into False.
		If Not bFuncaoObrigatoriaSalva Then Obrigatorio = False


		' Read before the DB call so the insert-or-update choice reflects the state before saving.
		bInseriu = Not CodFp.HasValue

		DBFuncaoProfissional.Salva(Me, Trans)

		If bInseriu Then
			DBFuncaoProfissional.SalvaRegras(Me)
		Else
			'remove todas as regraqs e salva novamente
			Dim htDicRegrasExcecao As New Generic.Dictionary(Of Integer, BOEscalaRegraEntidade)
			'salvar excecao
			For Each itmX As Generic.KeyValuePair(Of Integer, BOEscalaRegraEntidade) In Regras
				htDicRegrasExcecao.Add(itmX.Key, itmX.Value)
			Next

			' Stored rules are deleted after their in-memory copies were taken into
			' htDicRegrasExcecao; Carrega then reloads the record's fields and resets the name
			' copies.
			DBFuncaoProfissional.RemoveRegras(Me)

			Carrega(CodFp)

			' Carrega does not reset _Regras, so this is the same dictionary read above; it is
			' emptied before the saved copies are added back.
			Regras.Clear()
			'Recoloca a excecao
			For Each itmX As Generic.KeyValuePair(Of Integer, BOEscalaRegraEntidade) In htDicRegrasExcecao
				' The rule's CodEscalasEntidade is cleared before SalvaRegras writes it again,
				' because its stored row was removed above.
				itmX.Value.CodEscalasEntidade = Nothing
				Regras.Add(itmX.Key, itmX.Value)
			Next

			DBFuncaoProfissional.SalvaRegras(Me)

		End If

		' Reloads the shared cache so lookups see the saved record.
		CarregaListaFuncaoProfissional()
	End Sub

	Public Sub Remove(Optional ByVal Trans As Object = Nothing)
		' Both the code and the timestamp must be present; either one missing gives the same "not
		' yet saved" message.
		If Not _CodFp.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabFUNCOES_PROFISSIONAISSingular").ToLower()))
		If Not _Tstamp.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabFUNCOES_PROFISSIONAISSingular").ToLower()))


		' Only an explicit True blocks removal; Nothing or False lets it proceed.
		If Obrigatorio.HasValue Then
			If (If(Obrigatorio, False)) Then
				Throw New ApplicationException("Esta função é obrigatória no sistema e não pode ser alterada")
			End If
		End If

		DBFuncaoProfissional.Remove(Me, Trans)
		CarregaListaFuncaoProfissional()
	End Sub
#End Region

	''' <summary>
	''' Each miss costs a full reload of the cache followed by a second search; if that also fails,
	''' Nothing is returned.
	''' </summary>
	Public Shared Function RetornaFuncaoProfissional(FiltroFuncao As FiltroFuncaoProfissional) As BOFuncaoProfissional
		If lCacheFuncoesProfissionais Is Nothing Then
			CarregaListaFuncaoProfissional()
		End If

		Dim retorno As BOFuncaoProfissional = BuscaFuncaoProfissional(FiltroFuncao)
		If retorno Is Nothing Then
			CarregaListaFuncaoProfissional()
			retorno = BuscaFuncaoProfissional(FiltroFuncao)
		End If

		Return retorno
	End Function

	Public Shared Function BuscaFuncaoProfissional(FiltroFuncao As FiltroFuncaoProfissional) As BOFuncaoProfissional

		' Filter branches: code and short name must both match; code alone matches by code; short
		' name alone matches by name; with neither, the result is Nothing. For example, CodFp 3
		' with NomeCurto "" takes the second branch.
		If FiltroFuncao.CodFp.HasValue AndAlso Not String.IsNullOrEmpty(FiltroFuncao.NomeCurto) Then
			Return lCacheFuncoesProfissionais.Where(Function(x) x.CodFp.Value = FiltroFuncao.CodFp.Value And x.NomeCurto = FiltroFuncao.NomeCurto).Select(Function(x) x).FirstOrDefault()

		ElseIf FiltroFuncao.CodFp.HasValue AndAlso String.IsNullOrEmpty(FiltroFuncao.NomeCurto) Then
			Return lCacheFuncoesProfissionais.Where(Function(x) x.CodFp.Value = FiltroFuncao.CodFp.Value).Select(Function(x) x).FirstOrDefault()

		ElseIf (Not FiltroFuncao.CodFp.HasValue) AndAlso Not String.IsNullOrEmpty(FiltroFuncao.NomeCurto) Then
			Return lCacheFuncoesProfissionais.Where(Function(x) x.NomeCurto = FiltroFuncao.NomeCurto).Select(Function(x) x).FirstOrDefault()

		Else
			Return Nothing

		End If

	End Function

	Public Shared Sub CarregaListaFuncaoProfissional(oList As Object)
		If lCacheFuncoesProfissionais Is Nothing Then
			CarregaListaFuncaoProfissional()
		End If

		' oList is late-bound, so it must expose an Items collection with Clear and Add.
		oList.Items.Clear()

		For Each bo As BOFuncaoProfissional In lCacheFuncoesProfissionais
			' Each item shows NomeCurto and carries the code as text, e.g. CodFp 12 becomes "12".
			oList.Items.Add(New SyleNia.ListItem(bo.NomeCurto, CStr(bo.CodFp.Value)))
		Next

	End Sub
	Public Shared Sub CarregaListaFuncaoProfissional()

		' Replaces the whole shared list with every record returned for a Nothing filter.
		lCacheFuncoesProfissionais = CarregaArray(Nothing).ToList

	End Sub


End Class
