' Links a question group to a support service by their two codes, keeps its own code and Tstamp,
' and delegates persistence to DBQuestaoGrupoServicoApoio. The QuestaoGrupo and ServicoApoio
' getters resolve the referenced objects lazily and cache them in the _ref fields. They reload
' whenever the cached object no longer matches the stored code. Salva needs both codes set, Remove
' needs the link's own code and Tstamp, and the list and array loaders all forward a filter
' unchanged.
Imports comum.database

Public Class BOQuestaoGrupoServicoApoio
	Protected Friend _CodQuestaoGrupo As Nullable(Of Integer)
	''' <summary>
	''' Cached object for _CodQuestaoGrupo; changing CodQuestaoGrupo does not clear it, the getter
	''' below detects the mismatch on the next read.
	''' </summary>
	Protected Friend _refCodQuestaoGrupo As BOQuestaoGrupo
	Protected Friend _CodQuestaoGrupoServicoApoio As Nullable(Of Integer)
	Protected Friend _CodServico As Nullable(Of Integer)
	Protected Friend _refCodServico As BOServicoApoio
	Protected Friend _Tstamp As Nullable(Of Integer)
	Public Property CodQuestaoGrupo As Nullable(Of Integer)
		Get
			Return _CodQuestaoGrupo
		End Get

		Set(value As Nullable(Of Integer))
			_CodQuestaoGrupo = value
		End Set
	End Property

	Public ReadOnly Property QuestaoGrupo As BOQuestaoGrupo
		Get
			' Reloads when the cache is Nothing, when the code is unset, when the cached object
			' has no code, or when the codes differ. For example, with code 5 and a cached group
			' holding 3, Carrega(5) refills the same instance. With no code, a fresh empty object
			' is returned, never Nothing.
			Dim deveRecarregar As Boolean = False
			If (_refCodQuestaoGrupo Is Nothing) Then
				_refCodQuestaoGrupo = New BOQuestaoGrupo()
				deveRecarregar = True
			End If
			If Not (deveRecarregar) And Not (_CodQuestaoGrupo.HasValue) Then
				deveRecarregar = True
			End If
			' And evaluates both operands, but by this point the cache has been created above, so
			' the member access always has an object.
			If Not (deveRecarregar) And Not (_refCodQuestaoGrupo.CodQuestaoGrupo.HasValue) Then
				deveRecarregar = True
			End If
			If Not (deveRecarregar) Then
				' Comparing two Nullables yields Nothing if either is empty; the previous checks
				' guarantee both have values here, so this is a real True or False.
				If (_refCodQuestaoGrupo.CodQuestaoGrupo <> _CodQuestaoGrupo) Then
					deveRecarregar = True
				End If
			End If
			If deveRecarregar Then
				If Not (_CodQuestaoGrupo.HasValue) Then
					_refCodQuestaoGrupo = New BOQuestaoGrupo()
				Else
					' Carrega's Boolean result is not checked, so the getter returns whatever the
					' instance holds after the call. If that leaves CodQuestaoGrupo empty, every
					' later read loads again.
					_refCodQuestaoGrupo.Carrega(_CodQuestaoGrupo)
				End If
			End If
			Return _refCodQuestaoGrupo
		End Get
	End Property

	Public Property CodQuestaoGrupoServicoApoio As Nullable(Of Integer)
		Get
			Return _CodQuestaoGrupoServicoApoio
		End Get

		Set(value As Nullable(Of Integer))
			_CodQuestaoGrupoServicoApoio = value
		End Set
	End Property

	Public Property CodServico As Nullable(Of Integer)
		Get
			Return _CodServico
		End Get

		Set(value As Nullable(Of Integer))
			_CodServico = value
		End Set
	End Property

	Public ReadOnly Property ServicoApoio As BOServicoApoio
		Get
			' Same reload rule as QuestaoGrupo, keyed on _CodServico and the cached object's
			' CodServico; e.g. code 7 against a cached service holding 7 returns the cache without
			' touching the database.
			Dim deveRecarregar As Boolean = False
			If (_refCodServico Is Nothing) Then
				_refCodServico = New BOServicoApoio()
				deveRecarregar = True
			End If
			If Not (deveRecarregar) And Not (_CodServico.HasValue) Then
				deveRecarregar = True
			End If
			If Not (deveRecarregar) And Not (_refCodServico.CodServico.HasValue) Then
				deveRecarregar = True
			End If
			If Not (deveRecarregar) Then
				If (_refCodServico.CodServico <> _CodServico) Then
					deveRecarregar = True
				End If
			End If
			If deveRecarregar Then
				If Not (_CodServico.HasValue) Then
					_refCodServico = New BOServicoApoio()
				Else
					_refCodServico.Carrega(_CodServico)
				End If
			End If
			Return _refCodServico
		End Get
	End Property

	Public Property Tstamp As Nullable(Of Integer)
		Get
			Return _Tstamp
		End Get

		Set(value As Nullable(Of Integer))
			_Tstamp = value
		End Set
	End Property

	''' <summary>
	''' Clearing the _ref caches too means the next QuestaoGrupo or ServicoApoio read rebuilds them
	''' from the codes.
	''' </summary>
	Protected Sub ZeraObjeto()
		_CodQuestaoGrupo = Nothing
		_refCodQuestaoGrupo = Nothing
		_CodQuestaoGrupoServicoApoio = Nothing
		_CodServico = Nothing
		_refCodServico = Nothing
		_Tstamp = Nothing
	End Sub
	Public Function Carrega(CodQuestaoGrupoServicoApoio As Integer, Optional Trans As Object = Nothing) As Boolean
		Return DBQuestaoGrupoServicoApoio.Carrega(Me, CodQuestaoGrupoServicoApoio, Trans)
	End Function

	Public Function CarregaAK1(CodQuestaoGrupo As Nullable(Of Integer), CodServico As Nullable(Of Integer), Optional Trans As Object = Nothing) As Boolean
		Return DBQuestaoGrupoServicoApoio.CarregaAK1(Me, CodQuestaoGrupo, CodServico, Trans)
	End Function

	''' <summary>
	''' Same as CarregaListaAK1Excecao with no exception list.
	''' </summary>
	Public Shared Sub CarregaListaAK1(oList As Object, Filtro As FiltroQuestaoGrupoServicoApoio, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing)
		DBQuestaoGrupoServicoApoio.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
	End Sub

	Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroQuestaoGrupoServicoApoio, oExceptionList As Object, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing)
		DBQuestaoGrupoServicoApoio.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
	End Sub

	''' <summary>
	''' Array and DataTable loaders differ only in result shape; filter, limit and transaction pass
	''' through untouched.
	''' </summary>
	Public Shared Function CarregaArray(Filtro As FiltroQuestaoGrupoServicoApoio, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As BOQuestaoGrupoServicoApoio()
		Return DBQuestaoGrupoServicoApoio.CarregaArray(Filtro, nMaxReg, Trans)
	End Function

	Public Shared Function CarregaDT(Filtro As FiltroQuestaoGrupoServicoApoio, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As DataTable
		Return DBQuestaoGrupoServicoApoio.CarregaDT(Filtro, nMaxReg, Trans)
	End Function

	''' <summary>
	''' Only the presence of the two codes is checked; whether they refer to existing records is
	''' left to the DB layer. CodQuestaoGrupo is checked first.
	''' </summary>
	Public Sub Salva(Optional Trans As Object = Nothing)
		If Not (_CodQuestaoGrupo.HasValue) Then
			Throw New ApplicationException("Questao Grupo : Campo obrigatório não preenchido.")
		End If
		If Not (_CodServico.HasValue) Then
			Throw New ApplicationException("Tipo Socorro : Campo obrigatório não preenchido.")
		End If
		DBQuestaoGrupoServicoApoio.Salva(Me, Trans)
	End Sub

	Public Sub Remove(Optional Trans As Object = Nothing)
		' Both missing-value cases raise the same message.
		If Not (_CodQuestaoGrupoServicoApoio.HasValue) Then
			Throw New ApplicationException("Esta questaogrupoServicoApoio ainda não foi salva no banco de dados para poder ser removida.")
		End If
		If Not (_Tstamp.HasValue) Then
			Throw New ApplicationException("Esta questaogrupoServicoApoio ainda não foi salva no banco de dados para poder ser removida.")
		End If
		DBQuestaoGrupoServicoApoio.Remove(Me, Trans)
	End Sub

End Class
