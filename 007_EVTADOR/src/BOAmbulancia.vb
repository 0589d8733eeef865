''' <summary>
''' Holds one ambulance record as nullable fields and checks field lengths when they are assigned.
''' Before saving, it checks that the required fields are filled. Loading, listing, saving and
''' removal are all handed to DBAmbulancia. The Cidade property builds a BOCidade for CodCidade on
''' demand and caches it, reloading only when the cached city's code is missing or differs. Carrega
''' clears that cache, and the city object takes its database target from CurrentDB.
''' </summary>
Public Class BOAmbulancia

#Region " Propriedades do Objeto "

  ''' <summary>
  ''' Defaults to Producao and is copied into the cached city whenever Cidade builds or reloads it.
  ''' </summary>
  Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
  Protected Friend _Ativo As System.Nullable(Of Boolean)
  Protected Friend _CodAmb As System.Nullable(Of Int32)
  Protected Friend _CodCidade As System.Nullable(Of Int32)
  Protected Friend _Nome As String
  Protected Friend _Telefone As String
  Protected Friend _Tstamp As System.Nullable(Of Int32)

#End Region

#Region " Métodos Públicos do Objeto "

  Property [CurrentDB]() As eDatabases
    Get
      Return _DefaultDB
    End Get
    Set(ByVal Value As eDatabases)
      _DefaultDB = Value
    End Set
  End Property

  Property Ativo() As System.Nullable(Of Boolean)
    Get
      Return _Ativo
    End Get
    Set(ByVal Value As System.Nullable(Of Boolean))
      _Ativo = Value
    End Set
  End Property

  Property CodAmb() As System.Nullable(Of Int32)
    Get
      Return _CodAmb
    End Get
    Set(ByVal Value As System.Nullable(Of Int32))
      _CodAmb = Value
    End Set
  End Property

  Property CodCidade() As System.Nullable(Of Int32)
    Get
      Return _CodCidade
    End Get
    Set(ByVal Value As System.Nullable(Of Int32))
      _CodCidade = Value
    End Set
  End Property

  Protected Friend _refCodCidade As BOCidade
  ReadOnly Property Cidade() As BOCidade
    Get
      ' A reload happens if no city is cached, CodCidade is empty, the cached city has no code, or
      ' the codes differ. For example, with CodCidade=7 and a cached city holding 5, Carrega(7)
      ' runs; if the cached city holds 7, the same object is returned with no query.
      Dim reExecutar As Boolean = False

      If _refCodCidade Is Nothing Then
        _refCodCidade = New BOCidade
        _refCodCidade.CurrentDB = _DefaultDB
        reExecutar = True
      End If

      If Not reExecutar And (Not _CodCidade.HasValue) Then
        reExecutar = True
      End If

      If Not reExecutar And (Not _refCodCidade.CodCidade.HasValue) Then
        reExecutar = True
      End If

      If Not reExecutar Then
        If _refCodCidade.CodCidade.Value <> _CodCidade.Value Then
          reExecutar = True
        End If
      End If

      If reExecutar Then
        ' With no CodCidade, an empty BOCidade is returned instead of loading anything.
        If Not _CodCidade.HasValue Then
          _refCodCidade = New BOCidade
          _refCodCidade.CurrentDB = _DefaultDB
        Else
          _refCodCidade.CurrentDB = _DefaultDB
          _refCodCidade.Carrega(_CodCidade.Value)
        End If
      End If

      Return _refCodCidade
    End Get
  End Property

  Property Nome() As String
    Get
      Return _Nome
    End Get
    Set(ByVal value As String)
      ' Values over 50 characters are rejected. The localized message carries the field label, the
      ' limit and the rejected value.
      If value.Length > 50 Then
        Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmAmbulanciasColNOME"), "50", value))
      End If
      _Nome = value
    End Set
  End Property

  Property Telefone() As String
    Get
      Return _Telefone
    End Get
    Set(ByVal value As String)
      ' Same rule as Nome, with a 12-character limit.
      If value.Length > 12 Then
        Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmAmbulanciasColTELEFONE"), "12", value))
      End If
      _Telefone = value
    End Set
  End Property

  Property Tstamp() As System.Nullable(Of Int32)
    Get
      Return _Tstamp
    End Get
    Set(ByVal Value As System.Nullable(Of Int32))
      _Tstamp = Value
    End Set
  End Property

#End Region

#Region " Métodos Protegidos do Objeto "

  ''' <summary>
  ''' Strings go back to String.Empty, so Salva's required checks treat them as unfilled. The cached
  ''' city is dropped as well.
  ''' </summary>
  Protected Sub ZeraObjeto()
    _Ativo = Nothing
    _CodAmb = Nothing
    _CodCidade = Nothing
    _refCodCidade = Nothing
    _Nome = String.Empty
    _Telefone = String.Empty
    _Tstamp = Nothing
  End Sub

#End Region


#Region " Métodos Públicos Estáticos "

  Public Function Carrega(ByVal CodAmb As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
    Dim retorno As Boolean = DBAmbulancia.Carrega(Me, CodAmb, Trans)
    ' Dropping the cache makes the next Cidade read rebuild from the freshly loaded CodCidade and
    ' the current CurrentDB.
    _refCodCidade = Nothing
    Return retorno
  End Function

  Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroAmbulancia, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
    ' Passes Nothing as the third argument. nMaxReg defaults to 0, and UseDB defaults to Producao
    ' regardless of any instance's CurrentDB.
    DBAmbulancia.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
  End Sub

#End Region

#Region " Métodos Públicos "

  Sub Salva(Optional ByVal Trans As Object = Nothing)
    ' Checks run in the order city, name, phone, active, and the first missing one throws, so each
    ' call reports only one error. In VB, a Nothing string compares equal to String.Empty, so
    ' Nothing also fails the name and phone checks.
    If Not _CodCidade.HasValue Then
      Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmAmbulanciasColCOD_CIDADE")))
    End If
    If _Nome = String.Empty Then
      Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmAmbulanciasColNOME")))
    End If
    If _Telefone = String.Empty Then
      Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmAmbulanciasColTELEFONE")))
    End If
    If Not _Ativo.HasValue Then
      Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmAmbulanciasColATIVO")))
    End If
    DBAmbulancia.Salva(Me, Trans)
  End Sub

  Sub Remove(Optional ByVal Trans As Object = Nothing)
    ' Both the key and the timestamp must be present, and a missing one of either gives the same
    ' "not yet saved" message.
    If Not _CodAmb.HasValue Then Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), TeldeRex.ML.Valor("TabAMBULANCIASSingular").ToLower))
    If Not _Tstamp.HasValue Then Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), TeldeRex.ML.Valor("TabAMBULANCIASSingular").ToLower))
    DBAmbulancia.Remove(Me, Trans)
  End Sub

#End Region

End Class
