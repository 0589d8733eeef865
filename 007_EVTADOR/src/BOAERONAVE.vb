' Holds one aircraft record (active flag, code, owning air-transport code, name, timestamp) and
' forwards loading, listing, saving and removal to DBAeronave, which reads and writes the fields
' on this instance. The related BOTransporteAereo is fetched lazily from _CodTranspAereo and
' cached in _refCodTranspAereo. Carrega drops that cache so the next read follows the freshly
' loaded code. Salva and Remove check required fields before any database call, and CurrentDB is
' copied into the related object before it loads.
Imports TeldeRex

#If Not HideSAPH Then
Public Class BOAeronave

   ''' <summary>
   ''' Database used by this object and passed to the related object it loads. It defaults to
   ''' Producao, and ZeraObjeto leaves it unchanged.
   ''' </summary>
   Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

   Protected Friend _Ativo As Boolean?
   Protected Friend _CodNave As Integer?
   Protected Friend _CodTranspAereo As Integer?
   Protected Friend _refCodTranspAereo As BOTransporteAereo
   Protected Friend _Nome As String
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


   Public Property CodNave() As Integer?
      Get
         Return _CodNave
      End Get
      Set(ByVal Value As Integer?)
         _CodNave = Value
      End Set
   End Property


   Public Property CodTranspAereo() As Integer?
      Get
         Return _CodTranspAereo
      End Get
      Set(ByVal Value As Integer?)
         _CodTranspAereo = Value
      End Set
   End Property
   ''' <summary>
   ''' Reloads when the cache is new, either code is empty, or the codes differ. With
   ''' _CodTranspAereo = 5 and a cached object holding 3, it calls Carrega(5) on the same instance.
   ''' With no code it returns a fresh empty object instead. A cached object whose own code stays
   ''' empty is reloaded on every read.
   ''' </summary>
   Public ReadOnly Property TransporteAereo() As BOTransporteAereo
      Get
         Dim bDeveCarregarObj As Boolean = False

         If _refCodTranspAereo Is Nothing Then
            _refCodTranspAereo = New BOTransporteAereo
            _refCodTranspAereo.CurrentDB = _DefaultDB
            bDeveCarregarObj = True
         End If

         If bDeveCarregarObj = False And Not _CodTranspAereo.HasValue Then bDeveCarregarObj = True
         If bDeveCarregarObj = False And Not _refCodTranspAereo.CodTranspAereo.HasValue Then bDeveCarregarObj = True

         If bDeveCarregarObj = False Then If _refCodTranspAereo.CodTranspAereo.Value <> _CodTranspAereo.Value Then bDeveCarregarObj = True

         If bDeveCarregarObj Then
            If Not _CodTranspAereo.HasValue Then
               _refCodTranspAereo = New BOTransporteAereo
               _refCodTranspAereo.CurrentDB = _DefaultDB
            Else
               _refCodTranspAereo.CurrentDB = _DefaultDB
               _refCodTranspAereo.Carrega(_CodTranspAereo)
            End If
         End If

         Return _refCodTranspAereo
      End Get
   End Property

   Public Property Nome() As String
      Get
         Return _Nome
      End Get
      Set(ByVal Value As String)
         ' Nothing is accepted. A value of 51 or more characters throws before the field changes,
         ' so the old name stays.
         If Value IsNot Nothing AndAlso Value.Length > 50 Then
            Throw New System.ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmAeronavesColNOME"), "50", Value))
         Else
            _Nome = Value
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

#End Region

   Protected Sub ZeraObjeto()

      _Ativo = Nothing
      _CodNave = Nothing
      _CodTranspAereo = Nothing
      _refCodTranspAereo = Nothing
      _Nome = String.Empty
      _Tstamp = Nothing
   End Sub
   ''' <summary>
   ''' Clearing the cached related object after loading makes TransporteAereo fetch the one matching
   ''' the newly loaded code. The result is whatever DBAeronave.Carrega returns.
   ''' </summary>
   Public Function Carrega(ByVal CodNave As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
      Carrega = DBAeronave.Carrega(Me, CodNave, Trans)

      _refCodTranspAereo = Nothing
   End Function

   ''' <summary>
   ''' Calls the exception-list loader in DBAeronave with no exclusions.
   ''' </summary>
   Public Overloads Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroAeronave, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
      DBAeronave.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
   End Sub
   Public Sub Salva(Optional ByVal Trans As Object = Nothing)
      ' VB's = treats Nothing as an empty string, so the name check rejects both. Checks run in
      ' order, the first missing field is the one reported, and nothing is written.
      If Not _CodTranspAereo.HasValue Then Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmAeronavesColCOD_TRANSP_AEREO")))
   If _Nome = String.Empty Then Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmAeronavesColNOME")))
   If Not _Ativo.HasValue Then Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmAeronavesColATIVO")))

   DBAeronave.Salva(Me, Trans)
End Sub
   Public Sub Remove(Optional ByVal Trans As Object = Nothing)
      ' Both the key and the timestamp must be set. Either one missing gives the same
      ' not-yet-saved message, and nothing is removed.
      If Not _CodNave.HasValue Then Throw New System.ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabAERONAVESSingular").ToLower))
   If Not _Tstamp.HasValue Then Throw New System.ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabAERONAVESSingular").ToLower))
   DBAeronave.Remove(Me, Trans)
End Sub
End Class
#End If
