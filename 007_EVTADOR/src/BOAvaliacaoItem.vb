''' <summary>
''' Holds one answer to one question within an assessment. It stores the assessment and question
''' codes, the answer as a decimal, integer or text value, and a timestamp. Loading, saving,
''' removing and list queries are delegated to DBAvaliacaoItem, which receives this instance. The
''' Avaliacao and Questao properties load the related objects on demand from their codes, using the
''' database in CurrentDB. RespostaTexto renders the stored answer as display text. ConverteEscore
''' turns a score object into unsaved items keyed by special question codes.
''' </summary>
Public Class BOAvaliacaoItem
  ''' <summary>
  ''' Copied to the related assessment and question objects each time they are created or reloaded.
  ''' It is not copied when a cached related object is returned unchanged.
  ''' </summary>
  Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
  Protected Friend _CodAvaliacao As System.Nullable(Of Integer)
  ''' <summary>
  ''' Cached assessment for _CodAvaliacao; the Avaliacao getter replaces or reloads it whenever the
  ''' codes stop matching.
  ''' </summary>
  Protected Friend _refCodAvaliacao As BOAvaliacao
  Protected Friend _CodAvaliacaoItem As System.Nullable(Of Integer)
  Protected Friend _CodQuestao As System.Nullable(Of Integer)
  Protected Friend _refCodQuestao As BOQuestao
  Protected Friend _Tstamp As System.Nullable(Of Integer)
  Protected Friend _ValorDecimal As System.Nullable(Of Decimal)
  Protected Friend _ValorInt As System.Nullable(Of Integer)
  Protected Friend _ValorTexto As String
 
  Public SaveAs As Boolean = False
 
  Public Property CurrentDB() As eDatabases
    Get
      Return _DefaultDB
    End Get
    Set(ByVal value As eDatabases)
      _DefaultDB = value
    End Set
  End Property
  
  Public Property CodAvaliacao() As System.Nullable(Of Integer)
    Get
      Return _CodAvaliacao
    End Get
    Set(ByVal value As System.Nullable(Of Integer))
      _CodAvaliacao = value
    End Set
  End Property
 
 
  ''' <summary>
  ''' Reloads when nothing is cached, when either code is empty, or when the cached code differs
  ''' from _CodAvaliacao. Example: with CodAvaliacao 7, the first read calls Carrega(7). Setting
  ''' CodAvaliacao to 9 makes the next read call Carrega(9) on the same instance. A read with the
  ''' code still 7 returns the cache with no database call.
  ''' </summary>
  Public ReadOnly Property Avaliacao() As BOAvaliacao
    Get
      Dim bReload As Boolean = False
      If _refCodAvaliacao Is Nothing Then
        _refCodAvaliacao = New BOAvaliacao
        _refCodAvaliacao.CurrentDB = _DefaultDB
        bReload = True
      End If
    
      If Not bReload And Not _CodAvaliacao.HasValue Then
        bReload = True
      End If
      
      If Not bReload And Not _refCodAvaliacao.CodAvaliacao.HasValue Then
        bReload = True
      End If
      
      ' Reached only when both codes are set, so the .Value comparison cannot throw on an empty
      ' nullable.
      If Not bReload Then
        If _refCodAvaliacao.CodAvaliacao.Value <> _CodAvaliacao.Value Then
          bReload = True
        End If
      End If
      
      If bReload Then
        ' With no code there is nothing to load, so a fresh empty object replaces any previously
        ' loaded assessment.
        If Not _CodAvaliacao.HasValue Then
          _refCodAvaliacao = New BOAvaliacao
          _refCodAvaliacao.CurrentDB = _DefaultDB
        Else

          _refCodAvaliacao.CurrentDB = _DefaultDB
          _refCodAvaliacao.Carrega(_CodAvaliacao.Value)
        End If
      End If
          
      Return _refCodAvaliacao
    End Get
  End Property
   
  Public Property CodAvaliacaoItem() As System.Nullable(Of Integer)
    Get
      Return _CodAvaliacaoItem
    End Get
    Set(ByVal value As System.Nullable(Of Integer))
      _CodAvaliacaoItem = value
    End Set
  End Property
  
  Public Property CodQuestao() As System.Nullable(Of Integer)
    Get
      Return _CodQuestao
    End Get
    Set(ByVal value As System.Nullable(Of Integer))
      _CodQuestao = value
    End Set
  End Property
 
 
  ''' <summary>
  ''' Same reload rules as Avaliacao, keyed on _CodQuestao and the cached question's CodQuestao.
  ''' </summary>
  Public ReadOnly Property Questao() As BOQuestao
    Get
      Dim bReload As Boolean = False
      If _refCodQuestao Is Nothing Then
        _refCodQuestao = New BOQuestao
        _refCodQuestao.CurrentDB = _DefaultDB
        bReload = True
      End If
    
      If Not bReload And Not _CodQuestao.HasValue Then
        bReload = True
      End If
      
      If Not bReload And Not _refCodQuestao.CodQuestao.HasValue Then
        bReload = True
      End If
      
      If Not bReload Then
        If _refCodQuestao.CodQuestao.Value <> _CodQuestao.Value Then
          bReload = True
        End If
      End If
      
      If bReload Then
        If Not _CodQuestao.HasValue Then
          _refCodQuestao = New BOQuestao
          _refCodQuestao.CurrentDB = _DefaultDB
        Else

          _refCodQuestao.CurrentDB = _DefaultDB
          _refCodQuestao.Carrega(_CodQuestao.Value)
        End If
      End If
          
      Return _refCodQuestao
    End Get
  End Property
   
  Public Property Tstamp() As System.Nullable(Of Integer)
    Get
      Return _Tstamp
    End Get
    Set(ByVal value As System.Nullable(Of Integer))
      _Tstamp = value
    End Set
  End Property
  
  Public Property ValorDecimal() As System.Nullable(Of Decimal)
    Get
      Return _ValorDecimal
    End Get
    Set(ByVal value As System.Nullable(Of Decimal))
      _ValorDecimal = value
    End Set
  End Property
  
  Public Property ValorInt() As System.Nullable(Of Integer)
    Get
      Return _ValorInt
    End Get
    Set(ByVal value As System.Nullable(Of Integer))
      _ValorInt = value
    End Set
  End Property
  
  Public Property ValorTexto() As String
    Get
      Return _ValorTexto
    End Get
    Set(ByVal value As String)
      ' Nothing is accepted. A string of exactly 2000 characters passes and one of 2001 throws,
      ' with the rejected value quoted in the message.
      If (Not value Is Nothing) AndAlso (value.Length > 2000) Then
        Throw New ApplicationException(String.Format("ValorTexto só pode aceitar valores de até 2000 caracteres. O valor '{0}' não é válido.", value))
      End If
      _ValorTexto = value
    End Set
  End Property
 
  
  ''' <summary>
  ''' Clears every field except _DefaultDB and SaveAs. Text becomes an empty string rather than
  ''' Nothing, which RespostaTexto still reports as N/D.
  ''' </summary>
  Protected Sub ZeraObjeto()
    _CodAvaliacao = Nothing
    _refCodAvaliacao = Nothing
    _CodAvaliacaoItem = Nothing
    _CodQuestao = Nothing
    _refCodQuestao = Nothing
    _Tstamp = Nothing
    _ValorDecimal = Nothing
    _ValorInt = Nothing
    _ValorTexto = String.Empty
  End Sub
 
  
  ''' <summary>
  ''' The Boolean result and the transaction pass straight through to DBAvaliacaoItem.Carrega, keyed
  ''' by the item code.
  ''' </summary>
  Public Function Carrega(CodAvaliacaoItem As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
    Return DBAvaliacaoItem.Carrega(Me, CodAvaliacaoItem, Trans)
  End Function
  
  
  ''' <summary>
  ''' Loads by the alternate key made of the assessment and question codes, both passed as nullable.
  ''' </summary>
  Public Function CarregaAK1(CodAvaliacao As System.Nullable(Of Integer), CodQuestao As System.Nullable(Of Integer),  Optional ByVal Trans As Object = Nothing) As Boolean
    Return DBAvaliacaoItem.CarregaAK1(Me, CodAvaliacao, CodQuestao, Trans)
  End Function
 
  
  ''' <summary>
  ''' Same as CarregaListaAK1Excecao with no exception list.
  ''' </summary>
  Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroAvaliacaoItem, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao)
    DBAvaliacaoItem.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
  End Sub
  
  Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroAvaliacaoItem, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao)
    DBAvaliacaoItem.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, UseDB)
  End Sub
  
  Public Shared Function CarregaArray(ByVal Filtro As FiltroAvaliacaoItem, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As BOAvaliacaoItem()
    Return DBAvaliacaoItem.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
  End Function
  
  Public Shared Function CarregaDT(ByVal Filtro As FiltroAvaliacaoItem, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As Data.DataTable
    Return DBAvaliacaoItem.CarregaDT(Filtro, nMaxReg, Trans, UseDB)
  End Function
  
  ''' <summary>
  ''' Only the two foreign codes are checked here. CodAvaliacaoItem may be empty and all answer
  ''' values may be Nothing.
  ''' </summary>
  Public Sub Salva( Optional ByVal Trans As Object = Nothing)
    If Not _CodAvaliacao.HasValue Then
      Throw new ApplicationException("Avaliacao : Campo obrigatório não preenchido.")
    End If
    If Not _CodQuestao.HasValue Then
      Throw new ApplicationException("Questao : Campo obrigatório não preenchido.")
    End If
    
    DBAvaliacaoItem.Salva(Me, Trans)
  End Sub
 
  
  ''' <summary>
  ''' Both the item code and the timestamp must be set; either one missing throws the same message.
  ''' </summary>
  Public Sub Remove(Optional ByVal Trans As Object = Nothing)
    If Not _CodAvaliacaoItem.HasValue Then
      Throw new ApplicationException("Este avaliacaoitem ainda não foi salvo no banco de dados para poder ser removido.")
    End If
    If Not _Tstamp.HasValue Then
      Throw new ApplicationException("Este avaliacaoitem ainda não foi salvo no banco de dados para poder ser removido.")
    End If
    
    DBAvaliacaoItem.Remove( Me, Trans )
  End Sub

  
  ''' <summary>
  ''' The Questao parameter shadows the Questao property, so the type is read from the caller's
  ''' object, not the lazily loaded one. A Nothing argument yields N/D.
  ''' </summary>
  Public Function RespostaTexto(Questao As BOQuestao) As String
    Dim Out As String = String.Empty
    
    If Not (Questao Is Nothing) Then
      Dim bQuestaoFechadaUnica As Boolean? = (Questao.Tipo = SAPHPBO.Enumeradores.BoletimAPH.eQuestaoTipo.Bit)
      
      ' For this type ValorInt is read as yes or no: 0 gives "Não", and any other value, for
      ' example 5 or -1, gives "Sim". Integer questions take the typed-value branch.
      If bQuestaoFechadaUnica Then
        If ValorInt Is Nothing Then
          Out = Nothing
        ElseIf ValorInt = 0 Then
          Out = "Não"
        Else
          Out = "Sim"
        End If
      Else
        ' For non-Bit types the first value present wins, in the order decimal, integer, text.
        ' Example: ValorDecimal Nothing and ValorInt 3 give BOMisc.Texto(3) even when ValorTexto
        ' is set.
        If Not ValorDecimal Is Nothing Then
          Out = BOMisc.Texto(ValorDecimal)
        ElseIf Not ValorInt Is Nothing Then
          Out = BOMisc.Texto(ValorInt)
        ElseIf Not ValorTexto Is Nothing Then
          Out = ValorTexto
        End If
      End If
    End If
    
    ' Covers a null question, a Bit answer with no value, no value at all, and text that is empty
    ' or only spaces.
    If String.IsNullOrWhiteSpace(Out) Then
      Return "N/D"
    End If
    
    Return Out
  End Function
  
  
  ''' <summary>
  ''' Builds ten items, each holding CodQuestao and a single value: Etr and Tax go to ValorDecimal,
  ''' the rest to ValorInt. CodAvaliacao is left empty, so Salva throws until the caller sets it. A
  ''' Nothing score returns Nothing, not an empty list.
  ''' </summary>
  Public Shared Function ConverteEscore(escore As EscoreUS) As List(Of BOAvaliacaoItem)
    If Not escore Is Nothing Then
      Return New List(Of BOAvaliacaoItem) From {
        New BOAvaliacaoItem() With {.CodQuestao = SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.ETP_EscoreTraumaPadronizado, .ValorInt = escore.Etp},
        New BOAvaliacaoItem() With {.CodQuestao = SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.ETR, .ValorDecimal = escore.Etr},
        New BOAvaliacaoItem() With {.CodQuestao = SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.FC_FrequenciaCardiaca, .ValorInt = escore.Fc},
        New BOAvaliacaoItem() With {.CodQuestao = SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.FR_FrequenciaRespiratoria, .ValorInt = escore.Fr},
        New BOAvaliacaoItem() With {.CodQuestao = SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.Glasgow, .ValorInt = escore.Glasgow},
        New BOAvaliacaoItem() With {.CodQuestao = SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.HGT_Hemoglicoteste, .ValorInt = escore.Hgt},
        New BOAvaliacaoItem() With {.CodQuestao = SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.PAD_PressaoArterialDiastolica, .ValorInt = escore.PaDias},
        New BOAvaliacaoItem() With {.CodQuestao = SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.PAS_PressaoArterialSistolica, .ValorInt = escore.PaSist},
        New BOAvaliacaoItem() With {.CodQuestao = SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.SAT_SaturacaoOximetria, .ValorInt = escore.SatO2},
        New BOAvaliacaoItem() With {.CodQuestao = SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.TAX_TemperaturaAxilar, .ValorDecimal = escore.Tax}
      }
    End If
    
    Return Nothing
  End Function
End Class
