' Represents one stock record whose properties wrap Protected Friend fields, and hands every load,
' list, save and remove to DBEstoque. Callers fill the properties and then call Salva, which
' checks the required fields before DBEstoque.Salva receives the object. Carrega and CarregaAK1
' fill this same instance and return DBEstoque's Boolean result. Remove refuses an object whose
' CodEstoque is still Nothing.
Imports TeldeRex

Public Class BOEstoque
	Protected Friend _Clone As BOEstoque

#Region "Campos"
	Protected Friend _Ativo As Boolean?
	Protected Friend _CodBase As Integer?
	Protected Friend _CodEquipe As Integer?
	Protected Friend _CodEstoque As Integer?

	Protected Friend _Nome As String
	Protected Friend _Tipo As Integer?
	Protected Friend _Tstamp As Integer?

	Public Property Ativo As Boolean?
		Get
			Return _Ativo
		End Get
		Set(ByVal value As Boolean?)
			_Ativo = value
		End Set
	End Property

	Public Property CodBase As Integer?
		Get
			Return _CodBase
		End Get
		Set(ByVal value As Integer?)
			_CodBase = value
		End Set
	End Property

	Public Property CodEquipe As Integer?
		Get
			Return _CodEquipe
		End Get
		Set(ByVal value As Integer?)
			_CodEquipe = value
		End Set
	End Property

  Public Property CodEstoque As Integer?
    Get
      Return _CodEstoque
    End Get
    Set(ByVal value As Integer?)
      _CodEstoque = value
    End Set
  End Property

  Public Property Nome As String
    Get
      Return _Nome
    End Get
    Set(ByVal value As String)
      ' The check reads value.Length, so a 100-character name passes and a 101-character one
      ' throws before _Nome changes, leaving the old name in place.
      If value.Length > 100 Then
        Throw New ApplicationException(String.Format("Nome só pode aceitar valores de até 100 caracteres. O valor '{0}' não é válido.", value))
      End If

      _Nome = value
    End Set
  End Property

	Public Property Tipo As Integer?
		Get
			Return _Tipo
		End Get
		Set(ByVal value As Integer?)
			_Tipo = value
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

  ''' <summary>
  ''' Resets every field; _Nome becomes String.Empty rather than Nothing, so the Nome getter returns
  ''' an empty string after a reset.
  ''' </summary>
  Protected Sub ZeraObjeto()
    _Ativo = Nothing
    _CodBase = Nothing
    _CodEquipe = Nothing
    _CodEstoque = Nothing
    _Nome = String.Empty
    _Tipo = Nothing

    _Tstamp = Nothing

    _Clone = Nothing
  End Sub

#Region "CRUD Methods"

	Public Function Carrega(ByVal CodEstoque As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
		Return DBEstoque.Carrega(Me, CodEstoque, Opcoes)
	End Function

	''' <summary>
	''' Loads this instance by name rather than by key; the Boolean result comes straight from
	''' DBEstoque.CarregaAK1.
	''' </summary>
	Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
		Return DBEstoque.CarregaAK1(Me, FiltroNome, Opcoes)
	End Function

	''' <summary>
	''' Shares one code path with CarregaListaAK1Excecao, passing Nothing as the exception list.
	''' </summary>
	Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroEstoque, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0)
		DBEstoque.CarregaListaAK1Excecao(oList, Filtro, Nothing, Opcoes, MaxReg)
	End Sub

	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroEstoque, ByVal oExceptionList As Object, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0)
		DBEstoque.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, Opcoes, MaxReg)
	End Sub

	Public Shared Function CarregaArray(ByVal Filtro As FiltroEstoque, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOEstoque()
		Return DBEstoque.CarregaArray(Filtro, Opcoes, MaxReg)
	End Function

	Public Shared Function CarregaDT(ByVal Filtro As FiltroEstoque, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
		Return DBEstoque.CarregaDT(Filtro, Opcoes, MaxReg)
	End Function

	''' <summary>
	''' Checks Ativo, Nome and Tipo in that order and throws on the first one missing, with a
	''' message built from ML.Valor of a column key; CodBase, CodEquipe and CodEstoque are not
	''' required here.
	''' </summary>
	Public Sub Salva(Optional ByVal Opcoes As BOOpcoes = Nothing)

		If _Ativo Is Nothing Then

      Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido!", ML.Valor("frmEstoquesColAtivo")))

    End If

    ' In Visual Basic a Nothing string compares equal to String.Empty, so a name that was never
    ' set also fails this check.
    If _Nome = String.Empty Then

      Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido!", ML.Valor("frmEstoquesColNome")))

    End If

		If _Tipo Is Nothing Then

      Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido!", ML.Valor("frmEstoquesColTipo")))

    End If

		DBEstoque.Salva(Me, Opcoes)

	End Sub

	Public Sub Remove(Optional ByVal Opcoes As BOOpcoes = Nothing)
    If _CodEstoque Is Nothing Then
      Throw New ApplicationException("Este estoque ainda não foi salvo no banco de dados para poder ser removido.")
    End If

    DBEstoque.Remove(Me, Opcoes)
  End Sub

#End Region

End Class
