Imports EVTADOR.SyleNia

Public Class BOUnidade
  ''' <summary>
  ''' Selects which database this object targets. It starts as Producao, but nothing shown in this
  ''' class reads it.
  ''' </summary>
  Friend _DefaultDB As eDatabases = eDatabases.Producao
  Public Property CurrentDB() As eDatabases
    Get
      Return _DefaultDB
    End Get
    Set(ByVal Value As eDatabases)
      _DefaultDB = Value
    End Set
  End Property

#Region "Declarações de variáveis internas"
  Friend _Ativo As System.Nullable(Of Boolean)
  Friend _Cod As System.Nullable(Of Integer)
  Friend _CodTipoLayout As System.Nullable(Of Integer)
  Friend _refCodTipoLayout As BOTipoLayout
  Friend _CodUnidade As String
  Friend _Nome As String
  Friend _Tstamp As System.Nullable(Of Integer)
  Friend _UltimaAlteracao As System.Nullable(Of DateTime)
#End Region

  ''' <summary>
  ''' Cache for the Singulares property. Neither Carrega nor ZeraObjeto clears it.
  ''' </summary>
  Friend _Singulares() As BOSingular
  Public ReadOnly Property Singulares() As BOSingular()
    Get
      ' The array is loaded on first access, filtered by the Cod at that moment, and then reused.
      ' If Cod changes later, the array still reflects the first value. If Cod is Nothing on first
      ' access, the filter receives Nothing.
      If _Singulares Is Nothing Then
        Dim oFiltro As New FiltroSingular
        oFiltro.CodUnidade = Me.Cod
        _Singulares = BOSingular.CarregaArray(oFiltro)
      End If

      Return _Singulares
    End Get
  End Property
#Region "Declarções de propriedades"
  Public Property Ativo() As System.Nullable(Of Boolean)
    Get
      Return _Ativo
    End Get
    Set(ByVal value As System.Nullable(Of Boolean))
      _Ativo = value
    End Set
  End Property
  Public Property Cod() As System.Nullable(Of Integer)
    Get
      Return _Cod
    End Get
    Set(ByVal value As System.Nullable(Of Integer))
      _Cod = value
    End Set
  End Property
  Public Property CodTipoLayout() As System.Nullable(Of Integer)
    Get
      Return _CodTipoLayout
    End Get
    Set(ByVal value As System.Nullable(Of Integer))
      _CodTipoLayout = value
    End Set
  End Property
  Public ReadOnly Property TipoLayout() As BOTipoLayout
    Get
      ' The cached layout is reloaded in four cases: no cached object exists, CodTipoLayout is
      ' empty, the cached object has no Cod, or the two codes differ. For example, with
      ' CodTipoLayout = 5 and a cached layout whose Cod is 3, the checks fall through to
      ' Carrega(5).
      Dim CarregarReferencia As Boolean = False

      If _refCodTipoLayout Is Nothing Then
        _refCodTipoLayout = New BOTipoLayout
        CarregarReferencia = True
      End If

      ' A non-short-circuit And is safe here because HasValue is read, not Value.
      If Not CarregarReferencia And Not _CodTipoLayout.HasValue Then
        CarregarReferencia = True
      End If

      If Not CarregarReferencia And Not _refCodTipoLayout.Cod.HasValue Then
        CarregarReferencia = True
      End If

      If Not CarregarReferencia Then
        ' Both Value reads are safe at this point, because the earlier checks already set the flag
        ' whenever either side is empty.
        If _refCodTipoLayout.Cod.Value <> _CodTipoLayout.Value Then
          CarregarReferencia = True
        End If
      End If

      If CarregarReferencia Then
        ' When CodTipoLayout is empty, the caller gets a blank layout instead of Nothing.
        If Not _CodTipoLayout.HasValue Then
          _refCodTipoLayout = New BOTipoLayout
        Else
          _refCodTipoLayout.Carrega(_CodTipoLayout.Value)
        End If
      End If


      Return _refCodTipoLayout
    End Get
  End Property
  Public Property CodUnidade() As String
    Get
      Return _CodUnidade
    End Get
    Set(ByVal value As String)
      ' Passing Nothing throws a NullReferenceException here, because Length is read before the
      ' limit is checked.
      If value.Length > 16 Then
        Throw New ApplicationException(String.Format("CodUnidade só pode aceitar valores de até 16 caracteres. O valor '{0}' não é válido.", value))
      Else
        _CodUnidade = value
      End If
    End Set
  End Property
  Public Property Nome() As String
    Get
      Return _Nome
    End Get
    Set(ByVal value As String)
      If value.Length > 60 Then
        Throw New ApplicationException(String.Format("Nome só pode aceitar valores de até 60 caracteres. O valor '{0}' não é válido.", value))
      Else
        _Nome = value
      End If
    End Set
  End Property
  Public Property Tstamp() As System.Nullable(Of Integer)
    Get
      Return _Tstamp
    End Get
    Set(ByVal value As System.Nullable(Of Integer))
      _Tstamp = value
    End Set
  End Property
  Public Property UltimaAlteracao() As System.Nullable(Of DateTime)
    Get
      Return _UltimaAlteracao
    End Get
    Set(ByVal value As System.Nullable(Of DateTime))
      _UltimaAlteracao = value
    End Set
  End Property
#End Region

#Region "Métodos e Funções"
  ''' <summary>
  ''' Resets every scalar field and the cached layout reference, but not the Singulares cache.
  ''' </summary>
  Protected Sub ZeraObjeto()
    _Ativo = Nothing
    _Cod = Nothing
    _CodTipoLayout = Nothing
    _refCodTipoLayout = Nothing
    _CodUnidade = String.Empty
    _Nome = String.Empty
    _Tstamp = Nothing
    _UltimaAlteracao = Nothing
  End Sub
  Public Function Carrega(ByVal Cod As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
    Carrega = DBUnidade.Carrega(Me, Cod, Trans)
    ' Dropping the cached layout makes the next TipoLayout access reload it for the newly loaded
    ' code.
    _refCodTipoLayout = Nothing
  End Function
  Public Function CarregaAK1(ByVal FiltroCodUnidade As String, Optional ByVal Trans As Object = Nothing) As Boolean
    CarregaAK1 = DBUnidade.CarregaAK1(Me, FiltroCodUnidade, Trans)
  End Function
  Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroUnidade, ByVal Ativo As Boolean, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
    ' The non-exception list variant delegates to the same routine with no exclusion list.
    DBUnidade.CarregaListaAK1Excecao(oList, Filtro, Ativo, Nothing, nMaxReg, Trans)
  End Sub
  Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroUnidade, ByVal Ativo As Boolean, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
    DBUnidade.CarregaListaAK1Excecao(oList, Filtro, Ativo, oExceptionList, nMaxReg, Trans)
  End Sub
  Public Shared Function CarregaArray(ByVal Filtro As FiltroUnidade, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOUnidade()
    CarregaArray = DBUnidade.CarregaArray(Filtro, nMaxReg, Trans)
  End Function
  Public Shared Function CarregaDT(ByVal Filtro As FiltroUnidade, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As System.Data.DataTable
    CarregaDT = DBUnidade.CarregaDT(Filtro, nMaxReg, Trans)
  End Function
  Public Sub Salva(Optional ByVal Trans As Object = Nothing)
    ' These checks run before any database call, so an incomplete object never reaches
    ' DBUnidade.Salva.
    If Not _Ativo.HasValue Then
      Throw New System.ApplicationException("Ativo: Campo obrigatório não preenchido.")
    End If
    ' In Visual Basic, comparing with = treats Nothing as equal to String.Empty, so a field that
    ' was never set also fails this check.
    If _CodUnidade = String.Empty Then
      Throw New System.ApplicationException("Código da Unidade: Campo obrigatório não preenchido.")
    End If
    If _Nome = String.Empty Then
      Throw New System.ApplicationException("Nome: Campo obrigatório não preenchido.")
    End If
    DBUnidade.Salva(Me, Trans)
  End Sub
  Public Sub Remove(Optional ByVal Trans As Object = Nothing)
    ' Removal needs both the key and the Tstamp that a load or save fills in. Either one missing
    ' raises the same message.
    If Not _Cod.HasValue Then
      Throw New System.ApplicationException("Este unidade ainda não foi salvo no banco de dados para poder ser removido.")
    End If
    If Not _Tstamp.HasValue Then
      Throw New System.ApplicationException("Este unidade ainda não foi salvo no banco de dados para poder ser removido.")
    End If
    DBUnidade.Remove(Me, Trans)
  End Sub
#End Region

#Region "Declarção geral de rotinas de manipulação do BD"
#End Region

End Class
