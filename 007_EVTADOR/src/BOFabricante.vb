''' <summary>
''' Represents one manufacturer record with Ativo, Cnpj, CodFabricante, Nome and Tstamp, each a
''' property over a Protected Friend field, and routes every load, list, save and remove to
''' DBFabricante. The Cnpj and Nome setters enforce length limits as values arrive. Salva enforces
''' only that Nome is filled, and Remove requires CodFabricante. CarregaListaAK1 and
''' CarregaListaAK1Excecao reach the same DBFabricante method, the first with no exception list.
''' </summary>
Public Class BOFabricante
  Protected Friend _Ativo As Boolean?

  Public Property Ativo As Boolean?
    Get
      Return _Ativo
    End Get
    Set(value As Boolean?)
      _Ativo = value
    End Set
  End Property

  Protected Friend _Cnpj As String

  Public Property Cnpj As String
    Get
      Return _Cnpj
    End Get
    Set(value As String)
      ' A 14-character Cnpj passes, while 15 characters throw with the rejected value in the
      ' message and _Cnpj keeps its old value.
      If value.Length > 14 Then
        Throw New ApplicationException(String.Format("Cnpj só pode aceitar valores de até 14 caracteres. O valor '{0}' não é válido.", value))
      End If

      _Cnpj = value
    End Set
  End Property

  Protected Friend _CodFabricante As Integer?

  Public Property CodFabricante As Integer?
    Get
      Return _CodFabricante
    End Get
    Set(value As Integer?)
      _CodFabricante = value
    End Set
  End Property

  Protected Friend _Nome As String

  Public Property Nome As String
    Get
      Return _Nome
    End Get
    Set(value As String)
      ' Follows the same pattern with a 100-character limit: 100 passes, and 101 throws before
      ' _Nome is touched.
      If value.Length > 100 Then
        Throw New ApplicationException(String.Format("Nome só pode aceitar valores de até 100 caracteres. O valor '{0}' não é válido.", value))
      End If

      _Nome = value
    End Set
  End Property

  ''' <summary>
  ''' Touches _Tstamp, which is declared near the end of the class; field order does not matter in
  ''' Visual Basic. Cnpj and Nome reset to String.Empty, not Nothing.
  ''' </summary>
  Protected Sub ZeraObjeto()
    _Ativo = Nothing
    _Cnpj = String.Empty
    _CodFabricante = Nothing
    _Nome = String.Empty
    _Tstamp = Nothing
  End Sub

#Region "Utility properties"

#End Region

#Region "CRUD Methods"

  Public Function Carrega(ByVal CodFabricante As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
    Return DBFabricante.Carrega(Me, CodFabricante, Opcoes)
  End Function

  Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
    Return DBFabricante.CarregaAK1(Me, FiltroNome, Opcoes)
  End Function

  Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroFabricante, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0)
    DBFabricante.CarregaListaAK1Excecao(oList, Filtro, Nothing, Opcoes, MaxReg)
  End Sub

  Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroFabricante, ByVal oExceptionList As Object, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0)
    DBFabricante.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, Opcoes, MaxReg)
  End Sub

  Public Shared Function CarregaArray(ByVal Filtro As FiltroFabricante, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOFabricante()
    Return DBFabricante.CarregaArray(Filtro, Opcoes, MaxReg)
  End Function

  Public Shared Function CarregaDT(ByVal Filtro As FiltroFabricante, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
    Return DBFabricante.CarregaDT(Filtro, Opcoes, MaxReg)
  End Function

  ''' <summary>
  ''' Ativo and Cnpj are not checked, so a manufacturer with neither can still reach
  ''' DBFabricante.Salva; a Nothing _Nome also fails here because it compares equal to String.Empty.
  ''' </summary>
  Public Sub Salva(Optional ByVal Opcoes As BOOpcoes = Nothing)

    If _Nome = String.Empty Then
      Throw New ApplicationException("Nome: Campo obrigatório não preenchido.")
    End If

    DBFabricante.Salva(Me, Opcoes)
  End Sub

  Public Sub Remove(Optional ByVal Opcoes As BOOpcoes = Nothing)
    If _CodFabricante Is Nothing Then
      Throw New ApplicationException("Este fabricante ainda não foi salvo no banco de dados para poder ser removido.")
    End If

    DBFabricante.Remove(Me, Opcoes)
  End Sub

#End Region

  Protected Friend _Tstamp As Integer?

  Public Property Tstamp As Integer?
    Get
      Return _Tstamp
    End Get
    Set(value As Integer?)
      _Tstamp = value
    End Set
  End Property

End Class
