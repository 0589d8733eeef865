' Represents a rule entity that links a BOEscalaRegra through CodEscalasRegras to an optional
' BOFuncaoProfissional and BOPessoa, and keeps child BOEscalaRegraFk rows in Parameters. Related
' objects are built lazily and cached, each set to this object's CurrentDB, and Carrega or
' ZeraObjeto clears those caches. Salva writes the entity through DBEscalaRegraEntidade, deletes
' every stored child whose CodFk matches, then saves the dictionary's children with CodFk set, so
' the stored children end up matching Parameters. Remove deletes the children before the entity,
' and CarregaFilhos refills Parameters from storage.
Imports TeldeRex

Public Class BOEscalaRegraEntidade	

	''' <summary>
	''' Starts at eDatabases.Producao; every lazily built related object gets this value before it
	''' loads, so it reads from the same database as the entity.
	''' </summary>
	Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

	'PROPRIEDADES ATÔMICAS


	Protected Friend _Argumento As String

	Protected Friend _CodEscalasEntidade As Global.System.Nullable(Of Integer)

	Protected Friend _CodEscalasRegras As Global.System.Nullable(Of Integer)
	Protected Friend _refCodEscalasRegras As BOEscalaRegra

	Protected Friend _CodFp As Global.System.Nullable(Of Integer)
	Protected Friend _refCodFp As BOFuncaoProfissional

	Protected Friend _CodPessoa As Global.System.Nullable(Of Integer)
	Protected Friend _refCodPessoa As BOPessoa

	Protected Friend _Descricao As String

	Protected Friend _Peso As Global.System.Nullable(Of Integer)

	Protected Friend _Sentido As Global.System.Nullable(Of Boolean)

	Protected Friend _TipoParametro As Global.System.Nullable(Of Integer)


	''' <summary>
	''' Created with the object and never replaced, only cleared by CarregaFilhos; Salva writes
	''' every entry back with CodFk set to this entity's key.
	''' </summary>
	Protected Friend _Parameters As New Dictionary(Of Integer, BOEscalaRegraFk)

	''' <summary>
	''' Returns the live dictionary, so callers add or remove children directly and the next Salva
	''' writes those changes.
	''' </summary>
	Public ReadOnly Property Parameters() As Dictionary(Of Integer, BOEscalaRegraFk)

		Get
			Return _Parameters
		End Get

	End Property

	Public Shared Function CarregaArray(ByVal Filtro As FiltroEscalaRegraEntidade, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOEscalaRegraEntidade()
		Return DBEscalaRegraEntidade.CarregaArray(Filtro, nMaxReg, Trans)
	End Function

	Public Property CurrentDB() As eDatabases
		Get
			Return _DefaultDB
		End Get
		Set(ByVal value As eDatabases)
			_DefaultDB = value
		End Set
	End Property

	Public Property Argumento() As String

	 Get
		  Return _Argumento
	 End Get

	 Set (ByVal value As String)

		  ' Values over 100 characters are rejected with a localized message that includes the
		  ' value; a Nothing value fails on .Length before anything is assigned.
		  If value.Length > 100 Then

				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEscalasRegrasEntidadesColARGUMENTO"), "100", value))

		  End If

		  _Argumento = value
	 End Set

	End Property


	Public Overloads Property CodEscalasEntidade() As Global.System.Nullable(Of Integer)

	 Get
		  Return _CodEscalasEntidade
	 End Get

	 Set (ByVal value As Global.System.Nullable(Of Integer))

		  _CodEscalasEntidade = value
	 ' Clearing the entity key also clears CodEscalasRegrasFk on every child in Parameters, so no
	 ' child keeps the key of a stored row; assigning a value leaves the children alone.
	 If Not value.HasValue Then 
		For Each ListValue As KeyValuePair(Of Integer, BOEscalaRegraFk) In _Parameters
			ListValue.Value.CodEscalasRegrasFk = Nothing
		Next

	 End If

	 End Set

	End Property


	Public Property CodEscalasRegras() As Global.System.Nullable(Of Integer)

	 Get
		  Return _CodEscalasRegras
	 End Get

	 Set (ByVal value As Global.System.Nullable(Of Integer))

		  ' Only a real change drops the cached rule. Nullable.Equals treats two empty values as
		  ' equal, so assigning the same code keeps the cache.
		  If Not Global.System.Nullable.Equals(_CodEscalasRegras, value) Then
			   _refCodEscalasRegras = Nothing
		  End If
		  _CodEscalasRegras = value
	 End Set

	End Property


	''' <summary>
	''' Once built, the cached object is returned as is until a changed CodEscalasRegras, Carrega
	''' or ZeraObjeto clears it. The exception is when the code is empty; then a fresh blank object
	''' replaces it.
	''' </summary>
	Public ReadOnly Property EscalaRegra() As BOEscalaRegra
		Get

			Dim bCarrega As Boolean = False

			If _refCodEscalasRegras Is Nothing Then
				_refCodEscalasRegras = New BOEscalaRegra()
				_refCodEscalasRegras.CurrentDB = _DefaultDB
				bCarrega = True
			End If

			If bCarrega = False And Not _CodEscalasRegras.HasValue Then
				bCarrega = True
			End If

			If bCarrega Then
				If Not _CodEscalasRegras.HasValue Then
					_refCodEscalasRegras = New BOEscalaRegra()
					_refCodEscalasRegras.CurrentDB = _DefaultDB
				Else
					' CurrentDB is copied before Carrega so the rule loads from this entity's
					' database.
					_refCodEscalasRegras.CurrentDB = _DefaultDB
					_refCodEscalasRegras.Carrega(_CodEscalasRegras.Value, Nothing)
				End If
			End If

			Return _refCodEscalasRegras
		End Get
	End Property


	Public Property CodFp() As Global.System.Nullable(Of Integer)

	 Get
		  Return _CodFp
	 End Get

	 Set (ByVal value As Global.System.Nullable(Of Integer))

		  _CodFp = value
	 End Set

	End Property


	''' <summary>
	''' Reloads when there is no cache, when CodFp is empty, when the cached object has no CodFp, or
	''' when the codes differ. Example: CodFp 12 with a cached function holding 12 returns the
	''' cache; set CodFp to 15 and the next read reloads the same instance with Carrega(15).
	''' </summary>
	Public ReadOnly Property FuncaoProfissional() As BOFuncaoProfissional
		Get

			Dim bCarrega As Boolean = False

			If _refCodFp Is Nothing Then
				_refCodFp = New BOFuncaoProfissional()
				_refCodFp.CurrentDB = _DefaultDB
				bCarrega = True
			End If

			If bCarrega = False And Not _CodFp.HasValue Then
				bCarrega = True
			End If

			If bCarrega = False And Not _refCodFp.CodFp.HasValue Then
				bCarrega = True
			End If

			If bCarrega = False Then
				If _refCodFp.CodFp.Value <> _CodFp.Value Then
					bCarrega = True
				End If
			End If

			If bCarrega Then
				' An empty CodFp gives a fresh blank object on each read, pointed at the same
				' database.
				If Not _CodFp.HasValue Then
					_refCodFp = New BOFuncaoProfissional()
					_refCodFp.CurrentDB = _DefaultDB
				Else
					_refCodFp.CurrentDB = _DefaultDB
					_refCodFp.Carrega(_CodFp.Value, Nothing)
				End If
			End If

			Return _refCodFp
		End Get
	End Property

	Public Property CodPessoa() As Global.System.Nullable(Of Integer)

	 Get
		  Return _CodPessoa
	 End Get

	 Set (ByVal value As Global.System.Nullable(Of Integer))

		  _CodPessoa = value
	 End Set

	End Property


	''' <summary>
	''' Uses the same reload rules as FuncaoProfissional, keyed by CodPessoa, so changing CodPessoa
	''' needs no manual cache reset.
	''' </summary>
	Public ReadOnly Property Pessoa() As BOPessoa
		Get

			Dim bCarrega As Boolean = False

			If _refCodPessoa Is Nothing Then
				_refCodPessoa = New BOPessoa()
				_refCodPessoa.CurrentDB = _DefaultDB
				bCarrega = True
			End If

			If bCarrega = False And Not _CodPessoa.HasValue Then
				bCarrega = True
			End If

			If bCarrega = False And Not _refCodPessoa.CodPessoa.HasValue Then
				bCarrega = True
			End If

			If bCarrega = False Then
				If _refCodPessoa.CodPessoa.Value <> _CodPessoa.Value Then
					bCarrega = True
				End If
			End If

			If bCarrega Then
				If Not _CodPessoa.HasValue Then
					_refCodPessoa = New BOPessoa()
					_refCodPessoa.CurrentDB = _DefaultDB
				Else
					_refCodPessoa.CurrentDB = _DefaultDB
					_refCodPessoa.Carrega(_CodPessoa.Value, Nothing)
				End If
			End If

			Return _refCodPessoa
		End Get
	End Property

	Public Property Descricao() As String

	 Get
		  Return _Descricao
	 End Get

	 Set (ByVal value As String)

		  ' The limit here is 1000 characters; longer values throw before assignment, and Nothing
		  ' fails on .Length.
		  If value.Length > 1000 Then

				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEscalasRegrasEntidadesColDESCRICAO"), "1000", value))

		  End If

		  _Descricao = value
	 End Set

	End Property


	Public Property Peso() As Global.System.Nullable(Of Integer)

	 Get
		  Return _Peso
	 End Get

	 Set (ByVal value As Global.System.Nullable(Of Integer))

		  _Peso = value
	 End Set

	End Property


	Public Property Sentido() As Global.System.Nullable(Of Boolean)

	 Get
		  Return _Sentido
	 End Get

	 Set (ByVal value As Global.System.Nullable(Of Boolean))

		  _Sentido = value
	 End Set

	End Property


	Public Property TipoParametro() As Global.System.Nullable(Of Integer)

	 Get
		  Return _TipoParametro
	 End Get

	 Set (ByVal value As Global.System.Nullable(Of Integer))

		  _TipoParametro = value
	 End Set

	End Property


	''' <summary>
	''' Sets strings to String.Empty and every code and cached reference to Nothing; Parameters and
	''' CurrentDB keep their contents.
	''' </summary>
	Protected Sub ZeraObjeto()

		_Argumento = String.empty

		_CodEscalasEntidade = Nothing

		_CodEscalasRegras = Nothing
		_refCodEscalasRegras = Nothing

		_CodFp = Nothing
		_refCodFp = Nothing

		_CodPessoa = Nothing
		_refCodPessoa = Nothing

		_Descricao = String.empty

		_Peso = Nothing

		_Sentido = Nothing

		_TipoParametro = Nothing

	End Sub

	''' <summary>
	''' After the load, all three caches are dropped so the related-object properties fetch again
	''' with the newly loaded codes; the database layer's Boolean is returned as is.
	''' </summary>
	Public Function Carrega(ByVal CodEscalasEntidade As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

		Dim ret As Boolean = DBEscalaRegraEntidade.Carrega(Me, CodEscalasEntidade, Trans)

		_refCodEscalasRegras = Nothing
		_refCodFp = nothing
		_refCodPessoa = Nothing

		Return ret
	End Function

	Public Overloads Sub Salva(Optional ByVal Trans As Object = Nothing)

		' Only CodEscalasRegras is required; CodFp, CodPessoa and the text fields may be empty.
		If Not _CodEscalasRegras.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasRegrasEntidadesColCOD_ESCALAS_REGRAS")))
		End If

		' The entity is saved before its children, so the CodFk values below use the key as it
		' stands after this call.
		DBEscalaRegraEntidade.Salva(Me, Trans)

	 Dim tbRelescalas_regras_fk As BOEscalaRegraFk()

	 Dim listItemRelescalas_regras_fk As Integer
	 ' Every stored child pointing at this entity is deleted before the dictionary is written
	 ' back, all under the same Trans, so children dropped from Parameters disappear and an empty
	 ' Parameters leaves none stored.
	 tbRelescalas_regras_fk = BOEscalaRegraFk.CarregaArray(New FiltroEscalaRegraFk() With {.CodFk = Me.CodEscalasEntidade}, , Trans)

	 For listItemRelescalas_regras_fk = 0 To tbRelescalas_regras_fk.Length - 1
		  tbRelescalas_regras_fk(listItemRelescalas_regras_fk).Remove(Trans)
	 Next

		For Each ListValue As KeyValuePair(Of Integer, BOEscalaRegraFk) In Parameters
			' Each child's CodFk is overwritten with this entity's key before it is saved,
			' whatever value it held before.
			ListValue.Value.CodFk = Me.CodEscalasEntidade
			ListValue.Value.Salva(Trans)
		Next

	End Sub

	Public overloads Sub Remove(Optional ByVal Trans As Object = Nothing)

	 ' Only a keyed entity can be removed, because the key is also the filter used to find its
	 ' children.
	 If Not _CodEscalasEntidade.HasValue Then
		  Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabESCALAS_REGRAS_ENTIDADESingular").ToLower()))
	 End If

	 Dim tbRelescalas_regras_fk As BOEscalaRegraFk()

	 Dim ListItemRelescalas_regras_fk As Integer
	 ' Children are deleted first, inside the same Trans, so no stored child is left pointing at
	 ' the entity once it is gone.
	 tbRelescalas_regras_fk = BOEscalaRegraFk.CarregaArray(New FiltroEscalaRegraFk() With {.CodFk = Me.CodEscalasEntidade}, , Trans)

	 For ListItemRelescalas_regras_fk = 0 To tbRelescalas_regras_fk.Length - 1
		  tbRelescalas_regras_fk(ListItemRelescalas_regras_fk).Remove(Trans)
	 Next

	 DBEscalaRegraEntidade.Remove(Me, Trans)

	End Sub

	''' <summary>
	''' Runs without a transaction. When CodEscalasEntidade has a value, Parameters is cleared and
	''' refilled from the stored rows, so an empty result leaves it empty.
	''' </summary>
	Public Sub CarregaFilhos()

		Try

			Dim Filtro As New FiltroEscalaRegraFk

			Dim FilhoItem As Integer

			Dim itens As BOEscalaRegraFk()

			' Without a key, Parameters is left exactly as it was.
			If Me.CodEscalasEntidade.HasValue Then

				itens = BOEscalaRegraFk.CarregaArray( New FiltroEscalaRegraFk() With {.CodFk = Me.CodEscalasEntidade.Value} )

				Parameters.Clear()

				For FilhoItem = 0 To itens.Length - 1
					' Keys come from each child's Parametro; Dictionary.Add throws
					' ArgumentException if two loaded children share a key, which leaves
					' Parameters partly filled.
					Parameters.Add(itens(FilhoItem).Parametro, itens(FilhoItem) )
				Next

			End If

		Catch ex As Exception

			Throw

		End Try

	End Sub

	Public AfastamentosProcessados As Boolean = False
	''' <summary>
	''' Shared by all instances, and Nothing until something assigns it.
	''' </summary>
	Public Shared theCache As SortedDictionary(Of Integer, BOEscalaRegraFk())

	Public Sub New()
	End Sub

End Class
