' Represents a leave period for a person (type, central, person, start date and number of days)
' and delegates persistence and queries to DBAfastamento. Three related objects (leave type,
' central and person) are loaded lazily from their codes and cached, and Carrega clears all three
' so they follow the loaded codes. Salva first queries for other leaves of the same person that
' overlap the period, excluding this record. It then checks required fields, saves, and finally
' calls DBAfastamento.ApagarAlocacoes with the same transaction object. Contem tests whether an
' instant falls inside the period.
Imports TeldeRex

#If Not HideSAPH Then
Public Class BOAfastamento

   ''' <summary>
   ''' Database for this object and for the related objects it creates. CarregaAK1 overwrites it
   ''' with its UseDB argument.
   ''' </summary>
   Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

   Protected Friend _CodAfastamento As Integer?
   Protected Friend _CodAfastamentoTipo As Integer?
   Protected Friend _refCodAfastamentoTipo As BOAfastamentoTipo
   Protected Friend _CodCentral As Integer?
   Protected Friend _refCodCentral As BOCentral
   Protected Friend _CodPessoa As Integer?
   Protected Friend _refCodPessoa As BOPessoa
   Protected Friend _DataInicio As Date?
   Protected Friend _DiasAfastamento As Integer?
   Protected Friend _Tstamp As Integer?

#Region "Properties"

   Public Property CurrentDB() As eDatabases
      Get
         Return _DefaultDB
      End Get
      Set(ByVal Value As eDatabases)
         _DefaultDB = Value
      End Set
   End Property


   Public Property CodAfastamento() As Integer?
      Get
         Return _CodAfastamento
      End Get
      Set(ByVal Value As Integer?)
         _CodAfastamento = Value
      End Set
   End Property


   Public Property CodAfastamentoTipo() As Integer?
      Get
         Return _CodAfastamentoTipo
      End Get
      Set(ByVal Value As Integer?)
         _CodAfastamentoTipo = Value
      End Set
   End Property
   ''' <summary>
   ''' Loaded on demand. A new cache, an empty code on either side, or a code mismatch triggers a
   ''' reload. With no _CodAfastamentoTipo, a fresh empty object is returned instead of loading.
   ''' Central and Pessoa below follow the same steps.
   ''' </summary>
   Public ReadOnly Property AfastamentoTipo() As BOAfastamentoTipo
      Get
         Dim bDeveCarregarObj As Boolean = False

         If _refCodAfastamentoTipo Is Nothing Then
            _refCodAfastamentoTipo = New BOAfastamentoTipo
            _refCodAfastamentoTipo.CurrentDB = _DefaultDB
            bDeveCarregarObj = True
         End If

         If bDeveCarregarObj = False And Not _CodAfastamentoTipo.HasValue Then bDeveCarregarObj = True
         If bDeveCarregarObj = False And Not _refCodAfastamentoTipo.CodAfastamentoTipo.HasValue Then bDeveCarregarObj = True

         If bDeveCarregarObj = False Then If _refCodAfastamentoTipo.CodAfastamentoTipo.Value <> _CodAfastamentoTipo.Value Then bDeveCarregarObj = True

         If bDeveCarregarObj Then
            If Not _CodAfastamentoTipo.HasValue Then
               _refCodAfastamentoTipo = New BOAfastamentoTipo
               _refCodAfastamentoTipo.CurrentDB = _DefaultDB
            Else
               _refCodAfastamentoTipo.CurrentDB = _DefaultDB
               _refCodAfastamentoTipo.Carrega(_CodAfastamentoTipo)
            End If
         End If

         Return _refCodAfastamentoTipo
      End Get
   End Property

   Public Property CodCentral() As Integer?
      Get
         Return _CodCentral
      End Get
      Set(ByVal Value As Integer?)
         _CodCentral = Value
      End Set
   End Property
   ''' <summary>
   ''' With _CodCentral = 7 and a cached central holding 7, the cached object is returned without a
   ''' database call. Changing CodCentral to 8 makes the next read call Carrega(8) on the same
   ''' instance.
   ''' </summary>
   Public ReadOnly Property Central() As BOCentral
      Get
         Dim bDeveCarregarObj As Boolean = False

         If _refCodCentral Is Nothing Then
            _refCodCentral = New BOCentral
            _refCodCentral.CurrentDB = _DefaultDB
            bDeveCarregarObj = True
         End If

         If bDeveCarregarObj = False And Not _CodCentral.HasValue Then bDeveCarregarObj = True
         If bDeveCarregarObj = False And Not _refCodCentral.CodCentral.HasValue Then bDeveCarregarObj = True

         If bDeveCarregarObj = False Then If _refCodCentral.CodCentral.Value <> _CodCentral.Value Then bDeveCarregarObj = True

         If bDeveCarregarObj Then
            If Not _CodCentral.HasValue Then
               _refCodCentral = New BOCentral
               _refCodCentral.CurrentDB = _DefaultDB
            Else
               _refCodCentral.CurrentDB = _DefaultDB
               _refCodCentral.Carrega(_CodCentral)
            End If
         End If

         Return _refCodCentral
      End Get
   End Property

   Public Property CodPessoa() As Integer?
      Get
         Return _CodPessoa
      End Get
      Set(ByVal Value As Integer?)
         _CodPessoa = Value
      End Set
   End Property
   ''' <summary>
   ''' Reuses the cached person only while its CodPessoa equals _CodPessoa. An empty code on either
   ''' side forces a reload or a fresh empty object.
   ''' </summary>
   Public ReadOnly Property Pessoa() As BOPessoa
      Get
         Dim bDeveCarregarObj As Boolean = False

         If _refCodPessoa Is Nothing Then
            _refCodPessoa = New BOPessoa
            _refCodPessoa.CurrentDB = _DefaultDB
            bDeveCarregarObj = True
         End If

         If bDeveCarregarObj = False And Not _CodPessoa.HasValue Then bDeveCarregarObj = True
         If bDeveCarregarObj = False And Not _refCodPessoa.CodPessoa.HasValue Then bDeveCarregarObj = True

         If bDeveCarregarObj = False Then If _refCodPessoa.CodPessoa.Value <> _CodPessoa.Value Then bDeveCarregarObj = True

         If bDeveCarregarObj Then
            If Not _CodPessoa.HasValue Then
               _refCodPessoa = New BOPessoa
               _refCodPessoa.CurrentDB = _DefaultDB
            Else
               _refCodPessoa.CurrentDB = _DefaultDB
               _refCodPessoa.Carrega(_CodPessoa)
            End If
         End If

         Return _refCodPessoa
      End Get
   End Property

   Public Property DataInicio() As Date?
      Get
         Return _DataInicio
      End Get
      Set(ByVal Value As Date?)
         _DataInicio = Value
      End Set
   End Property


   Public Property DiasAfastamento() As Integer?
      Get
         Return _DiasAfastamento
      End Get
      Set(ByVal Value As Integer?)
         _DiasAfastamento = Value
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

#End Region

#Region "Construtor"
   ''' <summary>
   ''' Returns an array from DBAfastamento.CarregaArray. It takes no database argument, unlike the
   ''' list loaders.
   ''' </summary>
   Public Shared Function CarregaArray(ByVal Filtro As FiltroAfastamento, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOAfastamento()
      CarregaArray = DBAfastamento.CarregaArray(Filtro, nMaxReg, Trans)
   End Function
#End Region

   ''' <summary>
   ''' Resets every field and cached related object to empty. _DefaultDB is kept.
   ''' </summary>
   Protected Sub ZeraObjeto()

      _CodAfastamento = Nothing
      _CodAfastamentoTipo = Nothing
      _refCodAfastamentoTipo = Nothing
      _CodCentral = Nothing
      _refCodCentral = Nothing
      _CodPessoa = Nothing
      _refCodPessoa = Nothing

      _DataInicio = Nothing
      _DiasAfastamento = Nothing
      _Tstamp = Nothing
   End Sub
   ''' <summary>
   ''' The three cached related objects are dropped after loading, so each navigation property
   ''' reloads against the codes just read.
   ''' </summary>
   Public Function Carrega(ByVal CodAfastamento As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
      Carrega = DBAfastamento.Carrega(Me, CodAfastamento, Trans)

      _refCodAfastamentoTipo = Nothing
      _refCodCentral = Nothing
      _refCodPessoa = Nothing
   End Function

   ''' <summary>
   ''' UseDB replaces _DefaultDB before the lookup, so it also governs later lazy loads. Set
   ''' DataInicio on this object before calling, because it is read as the second key part.
   ''' </summary>
   Public Function CarregaAK1(ByVal CodAfastamentoTipo As Integer?, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Boolean
      ' The alternate key pairs the given type with this object's DataInicio.
      _DefaultDB = UseDB
      CarregaAK1 = DBAfastamento.CarregaAK1(Me, CodAfastamentoTipo, DataInicio, Trans)

   End Function

   Public Overloads Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroAfastamento, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
      DBAfastamento.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
   End Sub
   ''' <summary>
   ''' oExceptionList names records the loader leaves out of oList. Salva uses it to keep the record
   ''' being edited from matching itself.
   ''' </summary>
   Public Overloads Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroAfastamento, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
      DBAfastamento.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, UseDB)
   End Sub
   Public Sub Salva(Optional ByVal Trans As Object = Nothing)
      ' The filter carries this person, start and length, with VerificaConflito set. Any row
      ' returned is treated below as a conflicting leave.
      Dim Filtro As New FiltroAfastamento
      Dim Itens As New SyleNia.TListBox
      Dim itemParaExcecao As New SyleNia.TListBox

      Filtro.CodPessoa = CodPessoa
      Filtro.DataInicioI = DataInicio
      Filtro.DiasAfastamento = DiasAfastamento
      Filtro.VerificaConflito = True


      ' A record that already has a key is excluded by its own code, so re-saving it does not
      ' report itself as a conflict. A new record has nothing to exclude.
      If CodAfastamento.HasValue Then
         Dim item As New SyleNia.ListItem(CodAfastamento.Value, CodAfastamento.Value)
         itemParaExcecao.Items.Add(item)
      End If

      ' The query runs before the required-field checks, using whatever values are set, even if
      ' some are still empty.
      CarregaListaAK1Excecao(Itens, Filtro, itemParaExcecao, 0, Trans, _DefaultDB)

      If Not _CodAfastamentoTipo.HasValue Then Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmAfastamentosColCOD_AFASTAMENTO_TIPO")))
      If Not _CodCentral.HasValue Then Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmAfastamentosColCOD_CENTRAL")))
      If Not _CodPessoa.HasValue Then Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmAfastamentosColCOD_PESSOA")))
      If Not _DataInicio.HasValue Then Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmAfastamentosColDATA_INICIO")))
      If Not _DiasAfastamento.HasValue Then Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmAfastamentosColDIAS_AFASTAMENTO")))

      ' Reached only after all required fields pass, so a missing field is reported before a
      ' conflict.
      If Itens.Items.Count > 0 Then Throw New System.ApplicationException("Já existe um cadastro de afastamento que conflita com esse período para a pessoa selecionada")

      ' If DBAfastamento.Salva throws, ApagarAlocacoes is not reached. Both calls receive the same
      ' Trans object.
      DBAfastamento.Salva(Me, Trans)

      DBAfastamento.ApagarAlocacoes(Me, Trans)
   End Sub
   ''' <summary>
   ''' Only the key is required here. The timestamp is not checked before DBAfastamento.Remove.
   ''' </summary>
   Public Sub Remove(Optional ByVal Trans As Object = Nothing)
      If Not _CodAfastamento.HasValue Then Throw New System.ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabAFASTAMENTOSSingular").ToLower))
      DBAfastamento.Remove(Me, Trans)
   End Sub

   ''' <summary>
   ''' Uses a half-open range: the start is included and the end is excluded. For a start of day D
   ''' at 08:00 and 3 days, D+3 at 07:59 returns True and D+3 at 08:00 returns False. DataInicio and
   ''' DiasAfastamento must both have values, or .Value throws InvalidOperationException. A negative
   ''' day count puts the end before the start, so every instant returns False.
   ''' </summary>
   Public Function Contem(ByVal HoraParaVerificar As Date) As Boolean
      Dim dataTMP As Date
      If HoraParaVerificar.Ticks >= DataInicio.Value.Ticks Then
         dataTMP = DataInicio.Value.AddDays(DiasAfastamento.Value)
         If HoraParaVerificar.Ticks < dataTMP.Ticks Then
            Return True
         End If
      End If

      Return False
   End Function
End Class
#End If
