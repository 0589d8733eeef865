' Represents one database row that links a checklist group and a checklist permission, plus an
' optional team type, and hands all loading, saving and removal to DBChecklistPermissaoEquipe. The
' nullable key fields are the source of truth. The three read-only reference properties build the
' related objects from those keys on demand, and reload them whenever the key has changed since
' the last access. Salva and Remove check the fields they need first, so incomplete objects are
' rejected before any database call is made.
Namespace Checklist
Public Class BOChecklistPermissaoEquipe
	''' <summary>
	''' Each key stays Nothing until it is set or loaded. Protected Friend lets subclasses and the
	''' rest of the assembly fill these fields without going through the properties.
	''' </summary>
	Protected Friend _CodChecklistGrupo As Integer?
	Protected Friend _CodChecklistPermissaoEquipe As Integer?
	Protected Friend _CodChecklistPermissao As Integer?
	Protected Friend _CodTipoEquipe As Integer?
	''' <summary>
	''' These cached related objects are filled lazily by ChecklistGrupo, ChecklistPermissao and
	''' TipoEquipe, and are always checked against the matching key field before they are returned.
	''' </summary>
	Protected Friend _refCodChecklistGrupo As BOChecklistGrupo
	Protected Friend _refCodChecklistPermissao As BOChecklistPermissao
	Protected Friend _refCodTipoEquipe As BOTipoEquipe
	Protected Friend _Tstamp As Integer?
	Public Sub New()
	End Sub
	Public Property CodChecklistGrupo() As Integer?
		Get
			Return _CodChecklistGrupo
		End Get
		Set(value As Integer?)
			_CodChecklistGrupo = value
		End Set
	End Property
	Public Property CodChecklistPermissaoEquipe() As Integer?
		Get
			Return _CodChecklistPermissaoEquipe
		End Get
		Set(value As Integer?)
			_CodChecklistPermissaoEquipe = value
		End Set
	End Property
	Public Property CodChecklistPermissao() As Integer?
		Get
			Return _CodChecklistPermissao
		End Get
		Set(value As Integer?)
			_CodChecklistPermissao = value
		End Set
	End Property
	Public Property CodTipoEquipe() As Integer?
		Get
			Return _CodTipoEquipe
		End Get
		Set(value As Integer?)
			_CodTipoEquipe = value
		End Set
	End Property
	''' <summary>
	''' A reload is needed when nothing is cached, when either key is Nothing, or when the keys
	''' differ. For example, if _CodChecklistGrupo is 5 and the cached object holds 3, it calls
	''' Carrega(5) on the cached instance. If it already holds 5, it is returned without a database
	''' call.
	''' </summary>
	Public ReadOnly Property ChecklistGrupo() As BOChecklistGrupo
		Get
			Dim reler As Boolean = False
			If _refCodChecklistGrupo Is Nothing Then
				_refCodChecklistGrupo = New BOChecklistGrupo()
				reler = True
			End If
			If reler = False And _CodChecklistGrupo Is Nothing Then reler = True
			If reler = False And _refCodChecklistGrupo.CodChecklistGrupo Is Nothing Then reler = True
			' This runs only once both keys are known to be non-Nothing, so the nullable
			' comparison always yields a real Boolean here.
			If reler = False Then If _refCodChecklistGrupo.CodChecklistGrupo <> _CodChecklistGrupo Then reler = True
			If reler Then
				' With no key set, a new empty object replaces the cache, so an earlier related
				' object is not returned after the key is cleared.
				If _CodChecklistGrupo Is Nothing Then
					_refCodChecklistGrupo = New BOChecklistGrupo()
				Else
					_refCodChecklistGrupo.Carrega(CType(_CodChecklistGrupo, Integer), Nothing)
				End If
			End If
			Return _refCodChecklistGrupo
		End Get
	End Property
	''' <summary>
	''' Uses the same cache-or-reload rule as ChecklistGrupo, keyed on _CodChecklistPermissao.
	''' </summary>
	Public ReadOnly Property ChecklistPermissao() As BOChecklistPermissao
		Get
			Dim reler As Boolean = False
			If _refCodChecklistPermissao Is Nothing Then
				_refCodChecklistPermissao = New BOChecklistPermissao()
				reler = True
			End If
			If reler = False And _CodChecklistPermissao Is Nothing Then reler = True
			If reler = False And _refCodChecklistPermissao.CodChecklistPermissao Is Nothing Then reler = True
			If reler = False Then If _refCodChecklistPermissao.CodChecklistPermissao <> _CodChecklistPermissao Then reler = True
			If reler Then
				If _CodChecklistPermissao Is Nothing Then
					_refCodChecklistPermissao = New BOChecklistPermissao()
				Else
					_refCodChecklistPermissao.Carrega(CType(_CodChecklistPermissao, Integer), Nothing)
				End If
			End If
			Return _refCodChecklistPermissao
		End Get
	End Property
	''' <summary>
	''' Uses the same cache-or-reload rule, keyed on _CodTipoEquipe. Because that key is optional, a
	''' link without a team type gets an empty BOTipoEquipe.
	''' </summary>
	Public ReadOnly Property TipoEquipe() As BOTipoEquipe
		Get
			Dim reler As Boolean = False
			If _refCodTipoEquipe Is Nothing Then
				_refCodTipoEquipe = New BOTipoEquipe()
				reler = True
			End If
			If reler = False And _CodTipoEquipe Is Nothing Then reler = True
			If reler = False And _refCodTipoEquipe.CodTipoEquipe Is Nothing Then reler = True
			If reler = False Then If _refCodTipoEquipe.CodTipoEquipe <> _CodTipoEquipe Then reler = True
			If reler Then
				If _CodTipoEquipe Is Nothing Then
					_refCodTipoEquipe = New BOTipoEquipe()
				Else
					_refCodTipoEquipe.Carrega(CType(_CodTipoEquipe, Integer), Nothing)
				End If
			End If
			Return _refCodTipoEquipe
		End Get
	End Property
	Public Property Tstamp() As Integer?
		Get
			Return _Tstamp
		End Get
		Set(value As Integer?)
			_Tstamp = value
		End Set
	End Property
	''' <summary>
	''' Resets every key, Tstamp and every cached reference, so the next reference access starts
	''' from a new empty object.
	''' </summary>
	Protected Sub ZeraObjeto()
		_CodChecklistGrupo = Nothing
		_CodChecklistPermissaoEquipe = Nothing
		_CodChecklistPermissao = Nothing
		_CodTipoEquipe = Nothing
		_refCodChecklistGrupo = Nothing
		_refCodChecklistPermissao = Nothing
		_refCodTipoEquipe = Nothing
		_Tstamp = Nothing
	End Sub
	''' <summary>
	''' Returns whatever Boolean the DB layer reports for the lookup by primary key. Trans is passed
	''' through, so the read can join an open transaction.
	''' </summary>
	Public Function Carrega(CodChecklistPermissaoEquipe As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Return DBChecklistPermissaoEquipe.Carrega(Me, CodChecklistPermissaoEquipe, Trans)
	End Function
	''' <summary>
	''' Looks up the row by the alternate key of group, permission and team type. Only the team type
	''' may be Nothing.
	''' </summary>
	Public Function CarregaAK1(CodChecklistGrupo As Integer, CodChecklistPermissao As Integer, CodTipoEquipe As Integer?, Optional ByVal Trans As Object = Nothing) As Boolean
		Return DBChecklistPermissaoEquipe.CarregaAK1(Me, CodChecklistGrupo, CodChecklistPermissao, CodTipoEquipe, Trans)
	End Function
	''' <summary>
	''' This is the no-exception-list form of CarregaListaAK1Excecao. An omitted nMaxReg arrives as
	''' 0.
	''' </summary>
	Public Shared Sub CarregaListaAK1(oList As Object, Filtro As FiltroChecklistPermissaoEquipe, Optional ByVal nMaxReg As Integer = Nothing, Optional ByVal Trans As Object = Nothing)
		DBChecklistPermissaoEquipe.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
	End Sub
	Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroChecklistPermissaoEquipe, oExceptionList As Object, Optional ByVal nMaxReg As Integer = Nothing, Optional ByVal Trans As Object = Nothing)
		DBChecklistPermissaoEquipe.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
	End Sub
	Public Shared Function CarregaArray(Filtro As FiltroChecklistPermissaoEquipe, Optional ByVal nMaxReg As Integer = Nothing, Optional ByVal Trans As Object = Nothing) As BOChecklistPermissaoEquipe()
		Return DBChecklistPermissaoEquipe.CarregaArray(Filtro, nMaxReg, Trans)
	End Function
	''' <summary>
	''' Only group and permission are required. CodTipoEquipe may stay Nothing. Each message takes
	''' its field label from TeldeRex.ML.Valor.
	''' </summary>
	Public Sub Salva(Optional ByVal Trans As Object = Nothing)
		If _CodChecklistGrupo Is Nothing Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", TeldeRex.ML.Valor("frmChecklistPermissaoEquipesColCodChecklistGrupo")))
		If _CodChecklistPermissao Is Nothing Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", TeldeRex.ML.Valor("frmChecklistPermissaoEquipesColCodChecklistPermissao")))
		DBChecklistPermissaoEquipe.Salva(Me, Trans)
	End Sub
	''' <summary>
	''' Both the primary key and Tstamp must be present, otherwise the object is treated as never
	''' saved and an ApplicationException is thrown before the DB layer is reached.
	''' </summary>
	Public Sub Remove(Optional ByVal Trans As Object = Nothing)
		If _CodChecklistPermissaoEquipe Is Nothing Then Throw New ApplicationException(String.Format("Este {0} ainda não foi salvo no banco de dados para poder ser removido.", TeldeRex.ML.Valor("TabCHECKLIST_PERMISSOES_EQUIPESSingular")))
		If _Tstamp Is Nothing Then Throw New ApplicationException(String.Format("Este {0} ainda não foi salvo no banco de dados para poder ser removido.", TeldeRex.ML.Valor("TabCHECKLIST_PERMISSOES_EQUIPESSingular")))
		DBChecklistPermissaoEquipe.Remove(Me, Trans)
	End Sub
End Class
End Namespace
