' Represents a leave type for a central (active flag, code, central, granted days, reason text,
' timestamp) and delegates reads and writes to DBAfastamentoTipo. The related BOCentral is loaded
' lazily from _CodCentral and cached until Carrega clears it, and CurrentDB is handed to it before
' it loads. Salva and Remove validate locally before touching the database. The list loaders can
' exclude given records through an exception list.
Imports TeldeRex

#If Not HideSAPH Then
Public Class BOAfastamentoTipo

   ''' <summary>
   ''' Database used here and by the cached central. CarregaAK1 replaces it with its UseDB argument,
   ''' and ZeraObjeto leaves it unchanged.
   ''' </summary>
   Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

   Protected Friend _Ativo As Boolean?
   Protected Friend _CodAfastamentoTipo As Integer?
   Protected Friend _CodCentral As Integer?
   Protected Friend _refCodCentral As BOCentral
   Protected Friend _DiasConcedidos As Integer?
   Protected Friend _Motivo As String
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


   Public Property Ativo() As Boolean?
      Get
         Return _Ativo
      End Get
      Set(ByVal Value As Boolean?)
         _Ativo = Value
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


   Public Property CodCentral() As Integer?
      Get
         Return _CodCentral
      End Get
      Set(ByVal Value As Integer?)
         _CodCentral = Value
      End Set
   End Property
   ''' <summary>
   ''' Reloads when the cache is new, either code is empty, or the codes differ, reusing the same
   ''' instance for Carrega. An empty _CodCentral yields a fresh unloaded BOCentral. With a cached
   ''' central holding 2 and _CodCentral = 2, no database call is made.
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

   ''' <summary>
   ''' This field is optional because Salva does not require it, so a type may be saved with no
   ''' granted days.
   ''' </summary>
   Public Property DiasConcedidos() As Integer?
      Get
         Return _DiasConcedidos
      End Get
      Set(ByVal Value As Integer?)
         _DiasConcedidos = Value
      End Set
   End Property


   Public Property Motivo() As String
      Get
         Return _Motivo
      End Get
      Set(ByVal Value As String)
         ' More than 200 characters throws and keeps the previous reason. A Nothing value raises
         ' NullReferenceException on Length.
         If Value.Length > 200 Then
            Throw New System.ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmAfastamentosTiposColMOTIVO"), "200", Value))
         Else
            _Motivo = Value
         End If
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
   ''' Delegates to DBAfastamentoTipo.CarregaArray with no database argument, so the target database
   ''' is left to that method.
   ''' </summary>
   Public Shared Function CarregaArray(ByVal Filtro As FiltroAfastamentoTipo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOAfastamentoTipo()
      CarregaArray = DBAfastamentoTipo.CarregaArray(Filtro, nMaxReg, Trans)
   End Function
#End Region


   Protected Sub ZeraObjeto()

      _Ativo = Nothing
      _CodAfastamentoTipo = Nothing
      _CodCentral = Nothing
      _refCodCentral = Nothing

      _DiasConcedidos = Nothing
      _Motivo = String.Empty
      _Tstamp = Nothing
   End Sub
   ''' <summary>
   ''' Drops the cached central after loading so Central follows the code just read. It returns the
   ''' result of DBAfastamentoTipo.Carrega.
   ''' </summary>
   Public Function Carrega(ByVal CodAfastamentoTipo As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
      Carrega = DBAfastamentoTipo.Carrega(Me, CodAfastamentoTipo, Trans)

      _refCodCentral = Nothing

   End Function

   ''' <summary>
   ''' Looks the type up by reason text. UseDB becomes this object's database first, so later
   ''' Central loads use it too.
   ''' </summary>
   Public Function CarregaAK1(ByVal FiltroMotivo As String, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Boolean
      _DefaultDB = UseDB
      CarregaAK1 = DBAfastamentoTipo.CarregaAK1(Me, FiltroMotivo, Trans)

   End Function

   Public Overloads Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroAfastamentoTipo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
      DBAfastamentoTipo.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
   End Sub
   ''' <summary>
   ''' oExceptionList lists records that DBAfastamentoTipo leaves out of oList. CarregaListaAK1
   ''' above is this same call with no exclusions.
   ''' </summary>
   Public Overloads Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroAfastamentoTipo, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
      DBAfastamentoTipo.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, UseDB)
   End Sub
   Public Sub Salva(Optional ByVal Trans As Object = Nothing)
      If Not _Ativo.HasValue Then Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmAfastamentosTiposColATIVO")))
      If Not _CodCentral.HasValue Then Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmAfastamentosTiposColCOD_CENTRAL")))
      ' The = comparison treats Nothing as empty, so a reason never set, or cleared by ZeraObjeto,
      ' fails here. Checks stop at the first missing field, before any write.
      If _Motivo = String.Empty Then Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmAfastamentosTiposColMOTIVO")))

      DBAfastamentoTipo.Salva(Me, Trans)
   End Sub
   Public Sub Remove(Optional ByVal Trans As Object = Nothing)
      ' Both key and timestamp must be set. They are checked in that order, and either one missing
      ' gives the same message.
      If Not _CodAfastamentoTipo.HasValue Then Throw New System.ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabAFASTAMENTO_TIPOSSingular").ToLower))
   If Not _Tstamp.HasValue Then Throw New System.ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabAFASTAMENTO_TIPOSSingular").ToLower))
   DBAfastamentoTipo.Remove(Me, Trans)
End Sub
End Class
#End If
