' Holds one parameter row, either for a specific outsourced team or, when CodTerceirizada is
' empty, the global default for that parameter type, and works out which row applies. The value
' sits in one of four typed fields, chosen by TipoValor. DBParametroTerceirizada does the
' persistence and reads or fills this instance's fields. Lookups lay team rows over defaults:
' CarregaAK1 falls back to the default row, and the CarregaArrayValores functions build
' dictionaries where team rows replace defaults. Salva checks the required fields and, for
' parameters flagged Unico, rejects a value another row of the same type already holds.
Imports SAPHPBO
Imports SyleNia
Imports TeldeRex

Public Class BOParametroTerceirizada
  ''' <summary>
  ''' Member values are the TipoParametro codes that CarregaAK1 and the CarregaValor helpers look
  ''' up, so changing a number changes which stored rows are read.
  ''' </summary>
  Public Enum eParametrosTercerizadas
    ServicoURI = 1
    ServicoUsuario = 2
    ServicoSenha = 3
    SAPHUsuario = 4
    SAPHSenha = 5
    ClienteIdentificadoUtilizar = 6
    ClienteIdentificadoTipoCliente = 7
    ClienteIdentificadoCodigoCliente = 8
    ClienteIdentificadoBandeiras = 9
    ClienteIdentificadoNomeCliente = 10
    ClienteIdentificadoCNPJ = 11
    ChamadoTimeoutAbertura = 12
    ChamadoIntervaloSincronismo = 13
    ServicoVersao = 14
    LimiteChegadaDestino = 15
    LimiteChegadaOrigem = 16
    LimiteDeslocar = 17
    LimiteParadoDestino = 18
    LimiteParadoOrigem = 19
  End Enum


  Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
  ''' <summary>
  ''' Database used by the lazy Terceirizada load and by the uniqueness queries in TestaValorUnico.
  ''' The Shared loaders take their own UseDB argument instead.
  ''' </summary>
  Public Property CurrentDB As eDatabases
    Get
      Return _DefaultDB
    End Get
    Set(ByVal value As eDatabases)
      _DefaultDB = value
    End Set
  End Property
  
  Protected Friend _CodPT As Nullable(Of Integer)
  Public Property CodPT As Nullable(Of Integer)
    Get
      Return _CodPT
    End Get
    Set(ByVal value As Nullable(Of Integer))
      _CodPT = value
    End Set
  End Property
  
  Protected Friend _Descricao As String
  Public Property Descricao As String
    Get
      Return _Descricao
    End Get
    Set(ByVal value As String)
      ' Assigning Nothing throws NullReferenceException at value.Length before the size check. A
      ' string of exactly 500 characters is accepted.
      If value.Length > 500 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmParametrosTerceirizadasColDESCRICAO"), "500", value))
      _Descricao = value
    End Set
  End Property
  
  Protected Friend _CodTerceirizada As Nullable(Of Integer)
  Public Property CodTerceirizada As Nullable(Of Integer)
    Get
      Return _CodTerceirizada
    End Get
    Set(ByVal value As Nullable(Of Integer))
      _CodTerceirizada = value
    End Set
  End Property
  
  Protected Friend _refCodTerceirizada As BOTerceirizada
  ''' <summary>
  ''' Loads the related team lazily and keeps it while its code still matches CodTerceirizada. If
  ''' CodTerceirizada is empty, it returns a blank BOTerceirizada instead of loading one. Carrega
  ''' and CarregaAK1 set the cache to Nothing so the next read reloads.
  ''' </summary>
  Public ReadOnly Property Terceirizada As BOTerceirizada
    Get
      Dim fCarrega As Boolean = False
      If _refCodTerceirizada Is Nothing Then
        _refCodTerceirizada = New BOTerceirizada
        _refCodTerceirizada.CurrentDB = _DefaultDB
        fCarrega = True
      End If
      ' Reload when there is no code to compare against on either side.
      If Not fCarrega And Not _CodTerceirizada.HasValue Then
        fCarrega = True
      End If
      If Not fCarrega And Not _refCodTerceirizada.CodTerceirizada.HasValue Then
        fCarrega = True
      End If
      If Not fCarrega Then
        ' Example: the cache holds team 3 and CodTerceirizada is now 5, so the cached object is
        ' reloaded with 5.
        If _refCodTerceirizada.CodTerceirizada.Value <> _CodTerceirizada.Value Then
          fCarrega = True
        End If
      End If
      If fCarrega Then
        ' The cached object is replaced, so team data loaded earlier does not stay behind once the
        ' code is cleared.
        If Not _CodTerceirizada.HasValue Then
          _refCodTerceirizada = New BOTerceirizada
          _refCodTerceirizada.CurrentDB = _DefaultDB
        Else
          _refCodTerceirizada.CurrentDB = _DefaultDB
          _refCodTerceirizada.Carrega(_CodTerceirizada.Value)
        End If
      End If
      Return _refCodTerceirizada
    End Get
  End Property
  
  Protected Friend _Editavel As Nullable(Of Boolean)
  Public Property Editavel As Nullable(Of Boolean)
    Get
      Return _Editavel
    End Get
    Set(ByVal value As Nullable(Of Boolean))
      _Editavel = value
    End Set
  End Property
  
  Protected Friend _Nome As String
  Public Property Nome As String
    Get
      Return _Nome
    End Get
    Set(ByVal value As String)
      If value.Length > 50 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmParametrosTerceirizadasColNOME"), "50", value))
      _Nome = value
    End Set
  End Property
  
  Protected Friend _TipoParametro As Nullable(Of Integer)
  Public Property TipoParametro As Nullable(Of Integer)
    Get
      Return _TipoParametro
    End Get
    Set(ByVal value As Nullable(Of Integer))
      _TipoParametro = value
    End Set
  End Property
  
  Protected Friend _TipoValor As Nullable(Of Integer)
  Public Property TipoValor As Nullable(Of Integer)
    Get
      Return _TipoValor
    End Get
    Set(ByVal value As Nullable(Of Integer))
      _TipoValor = value
    End Set
  End Property
  
  Protected Friend _Unico As Nullable(Of Boolean)
  Public Property Unico As Nullable(Of Boolean)
    Get
      Return _Unico
    End Get
    Set(ByVal value As Nullable(Of Boolean))
      _Unico = value
    End Set
  End Property
  
  Protected Friend _ValorBit As Nullable(Of Boolean)
  Public Property ValorBit As Nullable(Of Boolean)
    Get
      Return _ValorBit
    End Get
    Set(ByVal value As Nullable(Of Boolean))
      _ValorBit = value
    End Set
  End Property
  
  Protected Friend _ValorDate As Nullable(Of Date)
  Public Property ValorDate As Nullable(Of Date)
    Get
      Return _ValorDate
    End Get
    Set(ByVal value As Nullable(Of Date))
      _ValorDate = value
    End Set
  End Property
  
  Protected Friend _ValorInt As Nullable(Of Integer)
  Public Property ValorInt As Nullable(Of Integer)
    Get
      Return _ValorInt
    End Get
    Set(ByVal value As Nullable(Of Integer))
      _ValorInt = value
    End Set
  End Property
  
  Protected Friend _ValorString As String
  Public Property ValorString As String
    Get
      Return _ValorString
    End Get
    Set(ByVal value As String)
      If value.Length > 1000 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmParametrosTerceirizadasColVALOR_STRING"), "1000", value))
      _ValorString = value
    End Set
  End Property
  
  Protected Friend _Tstamp As Nullable(Of Integer)
  Public Property Tstamp As Nullable(Of Integer)
    Get
      Return _Tstamp
    End Get
    Set(ByVal value As Nullable(Of Integer))
      _Tstamp = value
    End Set
  End Property
  
  Public Function Carrega(ByVal CodPT As Integer,Optional ByVal Trans As Object = Nothing) As Boolean
    ' Drops the cached team so Terceirizada reloads it for whatever CodTerceirizada the load
    ' brings in.
    _refCodTerceirizada = Nothing
    Return DBParametroTerceirizada.Carrega(Me,CodPT,Trans)
  End Function

  Public Function CarregaAK1(ByVal TipoParametro As Integer,ByVal CodTerceirizada As Nullable(Of Integer),Optional ByVal Trans As Object = Nothing) As Boolean
    _refCodTerceirizada = Nothing
    ' Tries the team-specific row first. The second call, with Nothing as the team, reads the
    ' global default row for the same TipoParametro, so True can mean a default row was loaded.
    If DBParametroTerceirizada.CarregaAK1(Me,TipoParametro,CodTerceirizada,Trans) Then
      Return True
    ElseIf DBParametroTerceirizada.CarregaAK1(Me,TipoParametro,Nothing,Trans) Then        ' Parametros padroes
      Return True
    Else
      Return False
    End If
  End Function

  Public Shared Function CarregaArray(ByVal Filtro As FiltroParametroTerceirizada,Optional ByVal nMaxReg As Integer = 0,Optional ByVal Trans As Object = Nothing,Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOParametroTerceirizada()
    Return DBParametroTerceirizada.CarregaArray(Filtro,nMaxReg,Trans,UseDB)
  End Function

  Public Shared Function CarregaArrayValoresTerceirizada(ByVal CodTerceirizada As Integer,Optional ByVal Trans As Object = Nothing,Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOParametroTerceirizada()
    Try
      ' Loads every row of every team with an empty filter, then narrows the result in memory.
      Dim oArray() As BOParametroTerceirizada = CarregaArray(New FiltroParametroTerceirizada, , Trans, UseDB)
      Dim oColecao As New Dictionary(Of Integer, BOParametroTerceirizada)

      ' Defaults go in first, keyed by TipoParametro. Add throws if two default rows share a type,
      ' and the Catch below wraps that exception.
      For Each o As BOParametroTerceirizada In oArray.Where(Function(l) Not l.CodTerceirizada.HasValue)
        oColecao.Add(o.TipoParametro.Value, o)
      Next
      ' The indexer assignment overwrites the default for that type, or adds the type if there is
      ' no default. Example: default type 12 = 30 and team row type 12 = 60 leave type 12 = 60 in
      ' the result.
      For Each o2 As BOParametroTerceirizada In oArray.Where(Function(l) l.CodTerceirizada.HasValue AndAlso l.CodTerceirizada.Value = CodTerceirizada) 'adicona apenas valores especificos para a terceirizada na listagem
        oColecao(o2.TipoParametro.Value) = o2
      Next

      ' Dictionary value order follows insertion, so types that have a default come before types
      ' that exist only for this team.
      Return oColecao.Values.ToArray
    Catch ex As Exception
      Throw New ApplicationException(String.Format("Erro na carga do array de parâmetros da equipe: {0}", ex.Message), ex)
    End Try
  End Function

  Public Shared Function CarregaArrayValoresParametro(ByVal TipoParametro As Integer,Optional ByVal Trans As Object = Nothing,Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Dictionary(Of Integer,BOParametroTerceirizada)
    Try
      Dim oColecao As New Dictionary(Of Integer, BOParametroTerceirizada)
      ' Throws if any team comes back without a CodTerceirizada, because .Value is read on each
      ' one.
      Dim oTerceirizadas As New List(Of Integer)(From l In BOTerceirizada.CarregaArray(New FiltroTerceirizada, , Trans, UseDB) Select l.CodTerceirizada.Value)
      Dim oArray() As BOParametroTerceirizada = CarregaArray(New FiltroParametroTerceirizada With {.TipoParametro = TipoParametro}, , Trans, UseDB)    'traz valor default
      ' The default row is the first one with no team. If there is none, oValorDefault is Nothing.
      Dim oValorDefault As BOParametroTerceirizada = New List(Of BOParametroTerceirizada)(oArray).Find(Function(l) Not l.CodTerceirizada.HasValue)

      ' Key 0 always holds the default, even when it is Nothing. Key 0 matches the "0" item that
      ' CarregaListaTerceirizadas adds for global defaults.
      oColecao.Add(0, oValorDefault)
      ' Without a default the loop runs over an empty list, so no per-team copies are made.
      For Each nCodTerceirizada As Integer In If(oValorDefault Is Nothing, New List(Of Integer), oTerceirizadas)
        ' MemberwiseClone makes a shallow copy. Clearing CodPT marks the copy as not yet stored,
        ' so a later Salva would create a new row for that team.
        Dim o As BOParametroTerceirizada = oValorDefault.MemberwiseClone       'copia valor default
        o.CodPT = Nothing
        o.CodTerceirizada = nCodTerceirizada
        oColecao.Add(nCodTerceirizada, o)
      Next
      ' Real team rows replace the cloned defaults under their team code. A row whose team is no
      ' longer listed is still added.
      For Each o1 As BOParametroTerceirizada In (From l As BOParametroTerceirizada In oArray.ToList Where l.CodTerceirizada.HasValue).ToList
        oColecao(o1.CodTerceirizada.Value) = o1
      Next
      Return oColecao
    Catch ex As Exception
      Throw New ApplicationException(String.Format("Erro na carga do array de valores do parâmetro: {0}", ex.Message), ex)
    End Try
  End Function

  ''' <summary>
  ''' oList is late-bound and must expose Items with Clear and Add taking a ListItem.
  ''' </summary>
  Public Shared Sub CarregaListaTerceirizadas(ByVal oList As Object,ByVal Filtro As FiltroParametroTerceirizada,Optional ByVal nMaxReg As Integer = 0,Optional ByVal Trans As Object = Nothing,Optional ByVal UseDB As eDatabases = eDatabases.Producao)
    oList.Items.Clear()
    ' Value "0" stands for the global defaults, the same key CarregaArrayValoresParametro uses for
    ' the default row.
    oList.Items.Add(New ListItem(ML.Valor("wPadroesGLobais"), "0"))

    Dim oArray() As BOTerceirizada = BOTerceirizada.CarregaArray(New FiltroTerceirizada, nMaxReg, Trans, UseDB)

    For Each o As BOTerceirizada In oArray
      oList.Items.Add(New ListItem(o.Nome, CStr(o.CodTerceirizada.Value)))
    Next
  End Sub

  Public Sub Salva(Optional ByVal Trans As Object = Nothing)
    ' In VB, comparing a Nothing string with String.Empty yields True, so a Nothing name is
    ' rejected too. A name of only spaces passes.
    If _Nome = String.Empty Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmParametrosTerceirizadasColNOME")))
    If Not _TipoParametro.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmParametrosTerceirizadasColTIPO_PARAMETRO")))
    If Not _TipoValor.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmParametrosTerceirizadasColTIPO_VALOR")))
    If Not _Unico.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmParametrosTerceirizadasColUNICO")))

    ' The uniqueness query runs before the save. Any transaction passed in is handed on so the
    ' check sees uncommitted rows in it.
    If _Unico.Value Then TestaValorUnico(Trans)

    DBParametroTerceirizada.Salva(Me,Trans)
  End Sub
  
  ''' <summary>
  ''' Only the field that matches TipoValor is checked, and only when it has a value. An empty or
  ''' whitespace text is never tested. A TipoValor outside the four cases skips the check.
  ''' </summary>
  Private Sub TestaValorUnico(Optional ByVal Trans As Object = Nothing)
    If Not TipoValor.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmParametrosTerceirizadasColTIPO_VALOR")))
    Select Case CType(_TipoValor.Value, eTiposValorParametro)
      Case eTiposValorParametro.Bit
        If ValorBit.HasValue Then
          Dim oArrayValores() As BOParametroTerceirizada = BOParametroTerceirizada.CarregaArray(New FiltroParametroTerceirizada With {.ValorBit = ValorBit, .TipoParametro = TipoParametro.Value}, , Trans, _DefaultDB)
          If oArrayValores.Length > 0 Then
            ' Only the first match is compared. Example: a new row (no CodPT) whose value matches
            ' a stored row throws. Editing row 12 passes when the first match is row 12 itself,
            ' but throws if another row with that value comes first.
            If Not CodPT.HasValue OrElse (CodPT.HasValue AndAlso CodPT.Value <> oArrayValores(0).CodPT.Value) Then
              ' The message shows the conflicting row's team code as a number, or the
              ' global-defaults text when that row is a default.
              Throw New ApplicationException(String.Format("Este valor de parâmetro já está cadastrado para a equipe '{0}' ", If(oArrayValores(0).CodTerceirizada.HasValue, oArrayValores(0).CodTerceirizada.Value.ToString, ML.Valor("wPadroesGLobais"))))
            End If
          End If
        End If
      Case eTiposValorParametro.Data
        If ValorDate.HasValue Then
          Dim oArrayValores() As BOParametroTerceirizada = BOParametroTerceirizada.CarregaArray(New FiltroParametroTerceirizada With {.ValorDate = ValorDate, .TipoParametro = TipoParametro.Value}, , Trans, _DefaultDB)
          If oArrayValores.Length > 0 Then
            If Not CodPT.HasValue OrElse (CodPT.HasValue AndAlso CodPT.Value <> oArrayValores(0).CodPT.Value) Then
              Throw New ApplicationException(String.Format("Este valor de parâmetro já está cadastrado para a equipe '{0}' ", If(oArrayValores(0).CodTerceirizada.HasValue, oArrayValores(0).CodTerceirizada.Value.ToString, ML.Valor("wPadroesGLobais"))))
            End If
          End If
        End If
      Case eTiposValorParametro.Inteiro
        If ValorInt.HasValue Then
          Dim oArrayValores() As BOParametroTerceirizada = BOParametroTerceirizada.CarregaArray(New FiltroParametroTerceirizada With {.ValorInt = ValorInt, .TipoParametro = TipoParametro.Value}, , Trans, _DefaultDB)
          If oArrayValores.Length > 0 Then
            If Not CodPT.HasValue OrElse (CodPT.HasValue AndAlso CodPT.Value <> oArrayValores(0).CodPT.Value) Then
              Throw New ApplicationException(String.Format("Este valor de parâmetro já está cadastrado para a equipe '{0}' ", If(oArrayValores(0).CodTerceirizada.HasValue, oArrayValores(0).CodTerceirizada.Value.ToString, ML.Valor("wPadroesGLobais"))))
            End If
          End If
        End If
      Case eTiposValorParametro.Texto
        If Not String.IsNullOrWhiteSpace(ValorString) Then
          Dim oArrayValores() As BOParametroTerceirizada = BOParametroTerceirizada.CarregaArray(New FiltroParametroTerceirizada With {.ValorString = ValorString, .TipoParametro = TipoParametro.Value}, , Trans, _DefaultDB)
          If oArrayValores.Length > 0 Then
            If Not CodPT.HasValue OrElse (CodPT.HasValue AndAlso CodPT.Value <> oArrayValores(0).CodPT.Value) Then
              Throw New ApplicationException(String.Format("Este valor de parâmetro já está cadastrado para a equipe '{0}' ", If(oArrayValores(0).CodTerceirizada.HasValue, oArrayValores(0).CodTerceirizada.Value.ToString, ML.Valor("wPadroesGLobais"))))
            End If
          End If
        End If
    End Select
  End Sub

  Public Shared Function CarregaValorString(ByVal Tipo As eParametrosTercerizadas,ByVal CodTerceirizada As Integer) As String
    Dim o As New BOParametroTerceirizada
    ' The Boolean result is ignored, so the returned value is whatever the object holds after both
    ' lookup attempts. Nothing or whitespace becomes String.Empty.
    o.CarregaAK1(Tipo, CodTerceirizada)
    If String.IsNullOrWhiteSpace(o.ValorString) Then
      Return String.Empty
    Else
      Return o.ValorString
    End If
  End Function

  Public Shared Function CarregaValorInt(ByVal Tipo As eParametrosTercerizadas,ByVal CodTerceirizada As Integer) As Nullable(Of Integer)
    Dim o As New BOParametroTerceirizada
    o.CarregaAK1(Tipo, CodTerceirizada)
    ' The result is Nothing when the loaded row, or the fresh object, has no integer value.
    Return o.ValorInt
  End Function

  Public Shared Function CarregaValorBit(ByVal Tipo As eParametrosTercerizadas,ByVal CodTerceirizada As Integer) As Nullable(Of Boolean)
    Dim o As New BOParametroTerceirizada
    o.CarregaAK1(Tipo, CodTerceirizada)
    Return o.ValorBit
  End Function

  Public Sub Remove(Optional ByVal Trans As Object = Nothing)
    ' Only a row that already has a key can be removed.
    If Not _CodPT.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabPARAMETROS_EQUIPESSingular").ToLower))

    DBParametroTerceirizada.Remove(Me,Trans)
  End Sub

  ''' <summary>
  ''' Formats whichever field TipoValor selects. Missing Bit, Data or Inteiro values show
  ''' "&lt;indefinido&gt;". Text values are returned as stored, which may be Nothing. With no
  ''' TipoValor the result is an empty string.
  ''' </summary>
  Protected Function TextoValor() As String
    If TipoValor.HasValue Then
      Select Case CType(TipoValor.Value, eTiposValorParametro)
        Case eTiposValorParametro.Bit
          If ValorBit.HasValue Then
            Return ValorBit.Value.ToString
          Else
            Return "<indefinido>"
          End If
        Case eTiposValorParametro.Data
          If ValorDate.HasValue Then
            ' The output uses the current culture's short date and short time, joined by a space.
            Return String.Format("{0} {1}", ValorDate.Value.ToShortDateString, ValorDate.Value.ToShortTimeString)
          Else
            Return "<indefinido>"
          End If
        Case eTiposValorParametro.Inteiro
          If ValorInt.HasValue Then
            Return ValorInt.Value.ToString
          Else
            Return "<indefinido>"
          End If
        Case eTiposValorParametro.Texto
          Return ValorString
        Case Else
          Return ValorString
      End Select
    Else
      Return String.Empty
    End If
  End Function

  Public Shared Sub RemoveTerceirizada(ByVal CodTerceirizada As Integer,ByVal tran As Object)
    Dim oException As ApplicationException = Nothing
    Try
      ' Only rows tied to this team are loaded, so global defaults are never removed here.
      For Each oParametro As BOParametroTerceirizada In BOParametroTerceirizada.CarregaArray(New FiltroParametroTerceirizada With {.CodTerceirizada = CodTerceirizada},,tran)
        oParametro.Remove(tran)
      Next
    Catch ex As Exception
      ' The error is captured and rethrown after the Try. Rows already removed in earlier
      ' iterations are not restored by this method.
      oException = New ApplicationException(String.Format("Não foi possível remover os parâmetros da terceirizada {0}: {1}", CodTerceirizada, ex.Message), ex)
    End Try
    If Not oException Is Nothing Then
      Throw oException
    End If
  End Sub

  ''' <summary>
  ''' The output is the name, a tab, then the value. Example: Nome "Limite", Inteiro 30, no team and
  ''' Unico False gives "Limite", a tab, then "30 (Padrão)". A unique default shows
  ''' "&lt;Indefinido&gt;" because such a value belongs to one row only.
  ''' </summary>
  Public Overrides Function ToString() As String
    Dim o As New System.Text.StringBuilder(Me.Nome)
    o.Append(vbTab)
    If CodTerceirizada.HasValue Then
      o.Append(TextoValor)
    Else 'valores padrao
      If Unico.HasValue AndAlso Unico.Value = True Then
        o.Append("<Indefinido>")
      Else
        o.AppendFormat("{0} (Padrão)", TextoValor)
      End If
    End If
    Return o.ToString
  End Function

  ''' <summary>
  ''' This version takes the label from the caller and decides between stored and default by CodPT,
  ''' not by CodTerceirizada. So the cloned defaults from CarregaArrayValoresParametro, which have
  ''' an empty CodPT, are shown as "(Padrão)".
  ''' </summary>
  Public Overloads Function ToString(ByVal Nome As String) As String
    Dim o As New System.Text.StringBuilder(Nome)
    o.Append(vbTab)
    If CodPT.HasValue Then
      o.Append(TextoValor)
    Else 'valores padrao
      If Unico.HasValue AndAlso Unico.Value = True Then
        o.Append("<Indefinido>")
      Else
        o.AppendFormat("{0} (Padrão)", TextoValor)
      End If
    End If
    Return o.ToString
  End Function

End Class
