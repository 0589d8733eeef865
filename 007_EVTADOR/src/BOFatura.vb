' Represents one fatura record. Its Protected Friend fields are filled and read by DBFatura, and
' each public setter limits string lengths. Salva checks the required fields in a fixed order
' before calling DBFatura.Salva, and Remove requires both the key and Tstamp. The Usuario property
' loads the referenced BOUsuario lazily from CodUsuario, reusing the cached object while its code
' still matches. Carrega discards that cache so the next read reflects the loaded key. The shared
' DataTable functions pass the filter, row limit, transaction and database straight to DBFatura.
Imports TeldeRex

Public Class BOFatura


  ''' <summary>
  ''' Database copied into the BOUsuario lookup before it is created or reloaded, Producao by
  ''' default.
  ''' </summary>
  Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

#Region "Propriedades "
  Public Property CurrentDB() As eDatabases
    Get
      Return _DefaultDB
    End Get
    Set(ByVal value As eDatabases)
      _DefaultDB = value
    End Set
  End Property
  ''' <summary>
  ''' Esta Variavel DB só deve ser usada pela classe DBFatuas
  ''' </summary>
  Protected Friend _Bairro As String
   ''' <summary>
   ''' Limited to 50 characters. The localized error receives the column label, the limit and the
   ''' rejected value. The other string setters follow the same pattern with their own limits.
   ''' </summary>
   Public Property Bairro() As String
      Get
         Return _Bairro
      End Get
      Set
         If value.Length > 50 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmFaturasColBAIRRO"), "50", value))
         _Bairro = value
      End Set
   End Property
  ''' <summary>
  ''' The tax bases and amounts are nullable Single values stored without range checks. Of them,
  ''' Salva requires only BaseIss, Iss, ValorIss and ValorTotal.
  ''' </summary>
  Protected Friend _BaseCofins As Nullable(Of Single)
   Public Property BaseCofins() As Nullable(Of Single)
      Get
         Return _BaseCofins
      End Get
      Set
         _BaseCofins = value
      End Set
   End Property
  Protected Friend _BaseIr As Nullable(Of Single)
   Public Property BaseIr() As Nullable(Of Single)
      Get
         Return _BaseIr
      End Get
      Set
         _BaseIr = value
      End Set
   End Property
  Protected Friend _BaseIss As Nullable(Of Single)
   Public Property BaseIss() As Nullable(Of Single)
      Get
         Return _BaseIss
      End Get
      Set
         _BaseIss = value
      End Set
   End Property
  Protected Friend _BasePis As Nullable(Of Single)
   Public Property BasePis() As Nullable(Of Single)
      Get
         Return _BasePis
      End Get
      Set
         _BasePis = value
      End Set
   End Property
  Protected Friend _Cidade As String
   Public Property Cidade() As String
      Get
         Return _Cidade
      End Get
      Set
         If value.Length > 50 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmFaturasColCIDADE"), "50", value))
         _Cidade = value
      End Set
   End Property
  Protected Friend _CodCliente As String
   ''' <summary>
   ''' Limited to 25 characters; a 26-character code throws before the field changes.
   ''' </summary>
   Public Property CodCliente() As String
      Get
         Return _CodCliente
      End Get
      Set
         If value.Length > 25 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmFaturasColCOD_CLIENTE"), "25", value))
         _CodCliente = value
      End Set
   End Property
  Protected Friend _CodFatura As Nullable(Of Integer)
   ''' <summary>
   ''' The setter stores Nothing as Nothing and converts any other value with CInt. Remove needs
   ''' this key to be set.
   ''' </summary>
   Public Property CodFatura() As Nullable(Of Integer)
      Get
         Return _CodFatura
      End Get
      Set
         If (value Is Nothing) Then
            _CodFatura = Nothing
         Else
            _CodFatura = CInt(value)
         End If
      End Set
   End Property
  Protected Friend _CodUsuario As Nullable(Of Integer)
   ''' <summary>
   ''' Key behind the Usuario lookup, and required by Salva.
   ''' </summary>
   Public Property CodUsuario() As Nullable(Of Integer)
      Get
         Return _CodUsuario
      End Get
      Set
         If (value Is Nothing) Then
            _CodUsuario = Nothing
         Else
            _CodUsuario = CInt(value)
         End If
      End Set
   End Property
  Protected Friend _refCodUsuario As BOUsuario
   ''' <summary>
   ''' Lazily loads the referenced BOUsuario into _refCodUsuario. It reloads when nothing is cached,
   ''' when either code is missing, or when the codes differ. Example: _CodUsuario = 7 with a cached
   ''' CodUsuario of 7 returns the cache; changing _CodUsuario to 9 makes the next read call
   ''' Carrega(9) on the same instance.
   ''' </summary>
   Public ReadOnly Property Usuario() As BOUsuario
      Get

         Dim bCarrega As Boolean = False
         If _refCodUsuario Is Nothing Then
            _refCodUsuario = New BOUsuario()
            _refCodUsuario.CurrentDB = _DefaultDB
            bCarrega = True
         End If
         If ((bCarrega = False) And Not _CodUsuario.HasValue) Then
            bCarrega = True
         End If
         If ((bCarrega = False) And Not _refCodUsuario.CodUsuario.HasValue) Then
            bCarrega = True
         End If

         ' Both codes are known to hold values here, so comparing their .Value cannot fail.
         If (bCarrega = False) Then
            If (_refCodUsuario.CodUsuario.Value <> _CodUsuario.Value) Then
               bCarrega = True
            End If
         End If

         If (bCarrega = True) Then
            ' With no key, a new blank BOUsuario is returned on each read and the database is not
            ' queried.
            If _CodUsuario Is Nothing Then
               _refCodUsuario = New BOUsuario()
               _refCodUsuario.CurrentDB = _DefaultDB
            Else
               _refCodUsuario.CurrentDB = _DefaultDB
               _refCodUsuario.Carrega(_CodUsuario)
            End If
         End If
         Return _refCodUsuario
      End Get
   End Property
  Protected Friend _Cofins As Nullable(Of Single)
   Public Property Cofins() As Nullable(Of Single)
      Get
         Return _Cofins
      End Get
      Set
         _Cofins = value
      End Set
   End Property
  Protected Friend _Cpf As String
   ''' <summary>
   ''' Limited to 16 characters, the same limit as InscricaoEstadual.
   ''' </summary>
   Public Property Cpf() As String
      Get
         Return _Cpf
      End Get
      Set
         If value.Length > 16 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmFaturasColCPF"), "16", value))
         _Cpf = value
      End Set
   End Property
  Protected Friend _Data As Nullable(Of Date)
   ''' <summary>
   ''' Required by Salva.
   ''' </summary>
   Public Property Data() As Nullable(Of Date)
      Get
         Return _Data
      End Get
      Set
         _Data = value
      End Set
   End Property
  Protected Friend _DataConfirma As Nullable(Of Date)
   Public Property DataConfirma() As Nullable(Of Date)
      Get
         Return _DataConfirma
      End Get
      Set
         _DataConfirma = value
      End Set
   End Property
  Protected Friend _Endereco As String
   Public Property Endereco() As String
      Get
         Return _Endereco
      End Get
      Set
         If value.Length > 50 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmFaturasColENDERECO"), "50", value))
         _Endereco = value
      End Set
   End Property
  Protected Friend _InscricaoEstadual As String
   Public Property InscricaoEstadual() As String
      Get
         Return _InscricaoEstadual
      End Get
      Set
         If value.Length > 16 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmFaturasColINSCRICAO_ESTADUAL"), "16", value))
         _InscricaoEstadual = value
      End Set
   End Property
  Protected Friend _Ir As Nullable(Of Single)
   Public Property Ir() As Nullable(Of Single)
      Get
         Return _Ir
      End Get
      Set
         _Ir = value
      End Set
   End Property
  Protected Friend _Iss As Nullable(Of Single)
   Public Property Iss() As Nullable(Of Single)
      Get
         Return _Iss
      End Get
      Set
         _Iss = value
      End Set
   End Property
  Protected Friend _Nf As String
   ''' <summary>
   ''' Limited to 20 characters and required by Salva.
   ''' </summary>
   Public Property Nf() As String
      Get
         Return _Nf
      End Get
      Set
         If value.Length > 20 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmFaturasColNF"), "20", value))
         _Nf = value
      End Set
   End Property
  Protected Friend _Nome As String
   ''' <summary>
   ''' Limited to 60 characters.
   ''' </summary>
   Public Property Nome() As String
      Get
         Return _Nome
      End Get
      Set
         If value.Length > 60 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmFaturasColNOME"), "60", value))
         _Nome = value
      End Set
   End Property
  Protected Friend _Numeral As String
   ''' <summary>
   ''' Limited to 10 characters.
   ''' </summary>
   Public Property Numeral() As String
      Get
         Return _Numeral
      End Get
      Set
         If value.Length > 10 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmFaturasColNUMERAL"), "10", value))
         _Numeral = value
      End Set
   End Property
  Protected Friend _Pis As Nullable(Of Single)
   Public Property Pis() As Nullable(Of Single)
      Get
         Return _Pis
      End Get
      Set
         _Pis = value
      End Set
   End Property
  Protected Friend _Status As Nullable(Of Integer)
   ''' <summary>
   ''' The setter stores Nothing as Nothing and converts any other value with CInt; it has no range
   ''' check.
   ''' </summary>
   Public Property Status() As Nullable(Of Integer)
      Get
         Return _Status
      End Get
      Set
         If (value Is Nothing) Then
            _Status = Nothing
         Else
            _Status = CInt(value)
         End If
      End Set
   End Property
  Protected Friend _Tstamp As Nullable(Of Integer)
   ''' <summary>
   ''' Remove refuses to run unless this has a value, alongside CodFatura.
   ''' </summary>
   Public Property Tstamp() As Nullable(Of Integer)
      Get
         Return _Tstamp
      End Get
      Set
         If (value Is Nothing) Then
            _Tstamp = Nothing
         Else
            _Tstamp = CInt(value)
         End If
      End Set
   End Property
  Protected Friend _Uf As String
   ''' <summary>
   ''' Limited to 2 characters. "SP" is accepted, while "SPX" (length 3) throws.
   ''' </summary>
   Public Property Uf() As String
      Get
         Return _Uf
      End Get
      Set
         If value.Length > 2 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmFaturasColUF"), "2", value))
         _Uf = value
      End Set
   End Property
  Protected Friend _ValorCofins As Nullable(Of Single)
   Public Property ValorCofins() As Nullable(Of Single)
      Get
         Return _ValorCofins
      End Get
      Set
         _ValorCofins = value
      End Set
   End Property
  Protected Friend _ValorIr As Nullable(Of Single)
   Public Property ValorIr() As Nullable(Of Single)
      Get
         Return _ValorIr
      End Get
      Set
         _ValorIr = value
      End Set
   End Property
  Protected Friend _ValorIss As Nullable(Of Single)
   Public Property ValorIss() As Nullable(Of Single)
      Get
         Return _ValorIss
      End Get
      Set
         _ValorIss = value
      End Set
   End Property
  Protected Friend _ValorPis As Nullable(Of Single)
   Public Property ValorPis() As Nullable(Of Single)
      Get
         Return _ValorPis
      End Get
      Set
         _ValorPis = value
      End Set
   End Property
  Protected Friend _ValorTotal As Nullable(Of Single)
   ''' <summary>
   ''' Required by Salva; it is not computed from the individual tax values here.
   ''' </summary>
   Public Property ValorTotal() As Nullable(Of Single)
      Get
         Return _ValorTotal
      End Get
      Set
         _ValorTotal = value
      End Set
   End Property
#End Region

#Region "Construtores / Destruidores "
   ''' <summary>
   ''' Resets the strings to String.Empty and the nullables and cached Usuario to Nothing. A Salva
   ''' right after this fails on the first required check, BaseIss.
   ''' </summary>
   Protected Sub ZeraObjeto()
      _Bairro = String.Empty
      _BaseCofins = Nothing
      _BaseIr = Nothing
      _BaseIss = Nothing
      _BasePis = Nothing
      _Cidade = String.Empty
      _CodCliente = String.Empty
      _CodFatura = Nothing
      _CodUsuario = Nothing
      _refCodUsuario = Nothing
      _Cofins = Nothing
      _Cpf = String.Empty
      _Data = Nothing
      _DataConfirma = Nothing
      _Endereco = String.Empty
      _InscricaoEstadual = String.Empty
      _Ir = Nothing
      _Iss = Nothing
      _Nf = String.Empty
      _Nome = String.Empty
      _Numeral = String.Empty
      _Pis = Nothing
      _Status = Nothing
      _Tstamp = Nothing
      _Uf = String.Empty
      _ValorCofins = Nothing
      _ValorIr = Nothing
      _ValorIss = Nothing
      _ValorPis = Nothing
      _ValorTotal = Nothing
   End Sub

#End Region

#Region "Carrega por PK "
   ''' <summary>
   ''' DBFatura fills this instance from the primary key. Clearing the cached Usuario afterwards
   ''' makes the next Usuario read rebuild it from the newly loaded CodUsuario. The database call's
   ''' Boolean is returned unchanged.
   ''' </summary>
   Public Function Carrega(ByVal CodFatura As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
      Dim ret As Boolean = DBFatura.Carrega(Me, CodFatura, Trans)
      _refCodUsuario = Nothing
      Return ret
   End Function
#End Region

#Region "Salva / Remove  "
   ''' <summary>
   ''' Checks run in this order: BaseIss, CodUsuario, Data, Iss, Nf, ValorIss, ValorTotal. The first
   ''' missing field throws, so the message names only that field and DBFatura.Salva is never
   ''' reached.
   ''' </summary>
   Public Sub Salva(Optional ByVal Trans As Object = Nothing)

      If Not _BaseIss.HasValue Then Throw New ApplicationException(
            String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmFaturasColBASE_ISS")))
      If Not _CodUsuario.HasValue Then Throw New ApplicationException(
            String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmFaturasColCOD_USUARIO")))
      If Not _Data.HasValue Then Throw New ApplicationException(
            String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmFaturasColDATA")))
      If Not _Iss.HasValue Then Throw New ApplicationException(
            String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmFaturasColISS")))
      ' In VB, Nothing compares equal to String.Empty, so an unset Nf is rejected just like an
      ' empty one.
      If _Nf = String.Empty Then Throw New ApplicationException(
            String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmFaturasColNF")))
      If Not _ValorIss.HasValue Then Throw New ApplicationException(
            String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmFaturasColVALOR_ISS")))
      If Not _ValorTotal.HasValue Then Throw New ApplicationException(
            String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmFaturasColVALOR_TOTAL")))

      DBFatura.Salva(Me, Trans)
   End Sub
   ''' <summary>
   ''' Both CodFatura and Tstamp must be present before DBFatura.Remove is called, and either being
   ''' missing gives the same not-yet-saved message.
   ''' </summary>
   Public Sub Remove(Optional ByVal Trans As Object = Nothing)

      If Not _CodFatura.HasValue Then Throw New ApplicationException(
       String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabFATURASSingular").ToLower))
      If Not _Tstamp.HasValue Then Throw New ApplicationException(
       String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabFATURASSingular").ToLower))
      DBFatura.Remove(Me, Trans)
   End Sub

#End Region

#Region "DataTables"

   ''' <summary>
   ''' Shared and independent of any instance's CurrentDB; the database comes from UseDB, which
   ''' defaults to Producao.
   ''' </summary>
   Public Shared Function CarregaChamadoFaturarDT(ByVal Filtro As FiltroFatura, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
      Return DBFatura.CarregaChamadoFaturarDT(Filtro, nMaxReg, Trans, UseDB)
   End Function
   ''' <summary>
   ''' Delegates to DBFatura.CarregaDTDmed2, passing every argument through unchanged.
   ''' </summary>
   Public Shared Function CarregaDTDmed(ByVal Filtro As FiltroFatura, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
      Return DBFatura.CarregaDTDmed2(Filtro, nMaxReg, Trans, UseDB)
   End Function
   ''' <summary>
   ''' Returns the DataTable DBFatura builds for the filter, with the same parameter defaults as the
   ''' other DataTable functions.
   ''' </summary>
   Public Shared Function CarregaDT(ByVal Filtro As FiltroFatura, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
      Return DBFatura.CarregaDT(Filtro, nMaxReg, Trans, UseDB)
   End Function

#End Region

End Class
