' Business objects that hold one row each for service parameters, outgoing GPS data and GPS
' commands, and hand all loading, saving and removing to the matching shared DB classes
' (DBParametroServico, DBGPSEnviar, DBGPSComando). Each object keeps nullable backing fields, and
' its string setters throw ApplicationException when a value is too long. Salva checks the
' required fields before calling the data layer, and Remove throws unless the key is set.
' BOParametroServico also resolves its Central, Hospital and ServicoApoio objects on demand from
' its codes, reading them from the database chosen by CurrentDB. CarregaAK1 falls back from a
' hospital-specific parameter to a service-wide one and then to a general one.
Imports SAPHPBO

<Serializable()>
Public Class BOParametroServico
    ''' <summary>
    ''' CarregaAK1 takes one of these as the lookup key and passes the numeric value to the data
    ''' layer, so each member's number must match the stored parameter type; the sequence skips 4
    ''' and 5.
    ''' </summary>
    Public Enum eTiposParametro
        AbreChamado = 1
        SenhaLeitoDestinoObrigatorio = 2
        TipoSocorroCid = 3
        SinaisVitaisObrigatorio = 6
        CodConvenioObrigatorio = 7
        CodConvenioValidacaoUnimed = 8
        SelecaoDestino = 9
        GravidadeObrigatoria = 10
        CodClientePadrao = 11
        TipoClientePadrao = 12
        SelecaoEquipe_Tipos = 13
        SelecaoEquipe_Bases = 14
    End Enum
    ''' <summary>
    ''' Salva compares TipoValor against Inteiro to Data, so these values must stay as they
    ''' are.
    ''' </summary>
    Public Enum eTiposValor
        ''' <summary>
        ''' Salva checks other value columns only for Bit, Data, Inteiro and Varchar; for Decimal
        ''' and for 10 to 14 it saves without any cross-column check.
        ''' </summary>
        Inteiro = 1
        Varchar = 2
        Bit = 3
        Data = 4
        [Decimal] = 5
        TipoSocorroCid = 10
        SelecaoDestino = 11
        TipoCliente = 12
        TiposEquipe = 13
        Bases = 14
    End Enum


    '          _/    _/                _/        _/_/_/  _/          
    '     _/_/_/    _/_____/ _/  _/_/  _/_/____  _/    _/_/_/  _/  
    '   _/    _/  _/    _/  _/_/       _/    _/ _/   _/    _/  _/   
    '  _/    _/  _/    _/  _/     _/ _/    _/ _/   _/    _/  _/    
    '   _/_/_/    _/_/_/  _/       _/_/_/ _/   _/_/_/  _/_/_/  _/   
    '_____________________________________________________________ 
    'A tabela Parametros N„o Deve ser alterada, ela N„o armazena "Objetos de Neg¢cio" 
    'Esta Tabela DB serve PRINCIPALMENTE como Cache para Parametros que s„o efetivamente armazenados em 
    'BENEFICIO? DESCONTO? PS? ETC ECT e TAL. 
    '_____________________________________________________________ 
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    ''' <summary>
    ''' The Central, Hospital and ServicoApoio getters copy this value into the related object each
    ''' time they reload, so changing it takes effect at the next reload.
    ''' </summary>
    Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property
    ''' <summary>
    ''' The nullable code is what callers set; _refCodCentral only caches the BOCentral last loaded
    ''' for it and is compared against the code on every read of Central.
    ''' </summary>
    Protected Friend _CodCentral As Nullable(Of Integer)
    Protected Friend _refCodCentral As BOCentral
    Public Property CodCentral() As Nullable(Of Integer)
        Get
            Return _CodCentral
        End Get
        Set(ByVal _Value As Nullable(Of Integer))
            _CodCentral = _Value
        End Set
    End Property
    ''' <summary>
    ''' Reloads in four cases: no cached object yet, no code set, the cached object has no code, or
    ''' the cached code differs from _CodCentral. For example, with CodCentral = 5 and a cached
    ''' BOCentral holding 3, the getter calls Carrega(5) on the cached instance. With no code, every
    ''' read returns a new empty BOCentral, so changes made to it are not kept.
    ''' </summary>
    Public ReadOnly Property Central() As BOCentral
        Get
            Dim ForceReLoad As Boolean = False
            If _refCodCentral Is Nothing Then
                _refCodCentral = New BOCentral
                _refCodCentral.CurrentDB = _DefaultDB
                ForceReLoad = True
            End If
            ' VB And does not short-circuit, so these tests are staged one per line; the .Value
            ' reads further down run only after both codes are known to have values.
            If Not ForceReLoad And Not _CodCentral.HasValue Then ForceReLoad = True
            If Not ForceReLoad And Not _refCodCentral.CodCentral.HasValue Then ForceReLoad = True
            If Not ForceReLoad Then
                If _refCodCentral.CodCentral.Value <> _CodCentral.Value Then
                    ForceReLoad = True
                End If
            End If
            If ForceReLoad Then
                If Not _CodCentral.HasValue Then
                    _refCodCentral = New BOCentral
                    _refCodCentral.CurrentDB = _DefaultDB
                Else
                    ' CurrentDB is assigned again before Carrega so a database change made after
                    ' the first read reaches the cached object. The result of Carrega is not
                    ' checked, and the instance is returned either way.
                    _refCodCentral.CurrentDB = _DefaultDB
                    _refCodCentral.Carrega(_CodCentral.Value, Nothing)
                End If
            End If
            Return _refCodCentral
        End Get
    End Property
    Protected Friend _CodHospital As Nullable(Of Integer)
    Protected Friend _refCodHospital As BOHospital
    Public Property CodHospital() As Nullable(Of Integer)
        Get
            Return _CodHospital
        End Get
        Set(ByVal _Value As Nullable(Of Integer))
            _CodHospital = _Value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy-reload rules as Central, keyed on CodHospital: reload when nothing is cached, a
    ''' code is missing, or the codes differ. With no CodHospital, each read returns a new empty
    ''' BOHospital.
    ''' </summary>
    Public ReadOnly Property Hospital() As BOHospital
        Get
            Dim ForceReLoad As Boolean = False
            If _refCodHospital Is Nothing Then
                _refCodHospital = New BOHospital
                _refCodHospital.CurrentDB = _DefaultDB
                ForceReLoad = True
            End If
            If Not ForceReLoad And Not _CodHospital.HasValue Then ForceReLoad = True
            If Not ForceReLoad And Not _refCodHospital.CodHospital.HasValue Then ForceReLoad = True
            If Not ForceReLoad Then
                If _refCodHospital.CodHospital.Value <> _CodHospital.Value Then
                    ForceReLoad = True
                End If
            End If
            If ForceReLoad Then
                If Not _CodHospital.HasValue Then
                    _refCodHospital = New BOHospital
                    _refCodHospital.CurrentDB = _DefaultDB
                Else
                    _refCodHospital.CurrentDB = _DefaultDB
                    _refCodHospital.Carrega(_CodHospital.Value, Nothing)
                End If
            End If
            Return _refCodHospital
        End Get
    End Property
    Protected Friend _CodServico As Nullable(Of Integer)
    Protected Friend _refCodServico As BOServicoApoio
    Public Property CodServico() As Nullable(Of Integer)
        Get
            Return _CodServico
        End Get
        Set(ByVal _Value As Nullable(Of Integer))
            _CodServico = _Value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy-reload rules as Central, keyed on CodServico and returning a BOServicoApoio. It
    ''' reloads through Carrega(CodServico) when the cached object's code differs.
    ''' </summary>
    Public ReadOnly Property ServicoApoio() As BOServicoApoio
        Get
            Dim ForceReLoad As Boolean = False
            If _refCodServico Is Nothing Then
                _refCodServico = New BOServicoApoio
                _refCodServico.CurrentDB = _DefaultDB
                ForceReLoad = True
            End If
            If Not ForceReLoad And Not _CodServico.HasValue Then ForceReLoad = True
            If Not ForceReLoad And Not _refCodServico.CodServico.HasValue Then ForceReLoad = True
            If Not ForceReLoad Then
                If _refCodServico.CodServico.Value <> _CodServico.Value Then
                    ForceReLoad = True
                End If
            End If
            If ForceReLoad Then
                If Not _CodServico.HasValue Then
                    _refCodServico = New BOServicoApoio
                    _refCodServico.CurrentDB = _DefaultDB
                Else
                    _refCodServico.CurrentDB = _DefaultDB
                    _refCodServico.Carrega(_CodServico.Value, Nothing)
                End If
            End If
            Return _refCodServico
        End Get
    End Property
    ''' <summary>
    ''' Key of the parameter row. Remove throws while it is empty, and CarregaAK1 clears it when the
    ''' row came from a fallback level.
    ''' </summary>
    Protected Friend _CodPS As Nullable(Of Integer)
    Public Property CodPS() As Nullable(Of Integer)
        Get
            Return _CodPS
        End Get
        Set(ByVal _Value As Nullable(Of Integer))
            _CodPS = _Value
        End Set
    End Property
    Protected Friend _Descricao As String
    Public Property Descricao() As String
        Get
            Return _Descricao
        End Get
        Set(ByVal value As String)
            ' The exception message is built from localized texts: the field caption, the limit
            ' "4000" and the rejected value. The other length-checked setters in this class use
            ' the same template.
            If value.Length > 4000 Then
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmParametrosServicosColDESCRICAO"), "4000", value))
            End If
            _Descricao = value
        End Set
    End Property
    Protected Friend _Nome As String
    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal value As String)
            If value.Length > 50 Then
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmParametrosServicosColNOME"), "50", value))
            End If
            _Nome = value
        End Set
    End Property
    Protected Friend _TipoParametro As Nullable(Of Integer)
    Public Property TipoParametro() As Nullable(Of Integer)
        Get
            Return _TipoParametro
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _TipoParametro = value
        End Set
    End Property
    ''' <summary>
    ''' Held as a plain Integer, but Salva compares it with eTiposValor members, so it must hold one
    ''' of those numbers for the cross-column checks to apply.
    ''' </summary>
    Protected Friend _TipoValor As Nullable(Of Integer)
    Public Property TipoValor() As Nullable(Of Integer)
        Get
            Return _TipoValor
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _TipoValor = value
        End Set
    End Property
    ''' <summary>
    ''' Each value type has its own column. Salva throws when, for a Bit, Data, Inteiro or Varchar
    ''' parameter, certain other columns are also filled.
    ''' </summary>
    Protected Friend _ValorBit As Nullable(Of Boolean)
    Public Property ValorBit() As Nullable(Of Boolean)
        Get
            Return _ValorBit
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            _ValorBit = value
        End Set
    End Property
    Protected Friend _ValorDate As Nullable(Of Date)
    Public Property ValorDate() As Nullable(Of Date)
        Get
            Return _ValorDate
        End Get
        Set(ByVal value As Nullable(Of Date))
            _ValorDate = value
        End Set
    End Property
    Protected Friend _ValorDecimal As Nullable(Of Decimal)
    Public Property ValorDecimal() As Nullable(Of Decimal)
        Get
            Return _ValorDecimal
        End Get
        Set(ByVal value As Nullable(Of Decimal))
            _ValorDecimal = value
        End Set
    End Property
    Protected Friend _ValorInt As Nullable(Of Integer)
    Public Property ValorInt() As Nullable(Of Integer)
        Get
            Return _ValorInt
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _ValorInt = value
        End Set
    End Property
    Protected Friend _ValorString As String
    Public Property ValorString() As String
        Get
            Return _ValorString
        End Get
        Set(ByVal value As String)
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmParametrosColVALOR_STRING"), "100", value))
            End If
            _ValorString = value
        End Set
    End Property
    Protected Friend _Tstamp As Nullable(Of Integer)
    Public Property Tstamp() As Nullable(Of Integer)
        Get
            Return _Tstamp
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _Tstamp = value
        End Set
    End Property
    '_________________________________________________________  
    '                                      _____________________ 
    ' M E T H O D s - Set Default Values   _________________\___ 
    '___________________________________________________________ 
    Protected Sub ZeraObjeto()
        _CodCentral = Nothing
        _refCodCentral = Nothing
        _CodHospital = Nothing
        _refCodHospital = Nothing
        _CodServico = Nothing
        _refCodServico = Nothing
        _CodPS = Nothing
        _Descricao = String.Empty
        _Nome = String.Empty
        _TipoParametro = Nothing
        _TipoValor = Nothing
        _Tstamp = Nothing
        _ValorBit = Nothing
        _ValorDate = Nothing
        _ValorDecimal = Nothing
        _ValorInt = Nothing
        _ValorString = String.Empty
        _Tstamp = Nothing
    End Sub
    '_________________________________________________________  
    '                                      _____________________ 
    '  Database Methods - Loading!         _________________\___ 
    '___________________________________________________________ 
    Public Function CarregaPK(ByVal CodPS As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBParametroServico.CarregaPK(Me, CodPS, Trans)
    End Function
    ''' <summary>
    ''' Lookup by parameter type plus scope, trying up to three levels. For example, with Central 2,
    ''' Servico 4 and Hospital 7, it tries the exact (2,4,7) row, then (2,4,none) if all three codes
    ''' were given, then the general (none,none,none) row if Central and Servico were given. It
    ''' returns False when no level matches.
    ''' </summary>
    Public Function CarregaAK1(ByVal nTipoParametro As BOParametroServico.eTiposParametro, ByVal nCodCentral As Nullable(Of Integer), ByVal nCodServico As Nullable(Of Integer), ByVal nCodHospital As Nullable(Of Integer), Optional ByVal Trans As Object = Nothing) As Boolean
        ' The data layer's result is converted with CBool.
        If CBool(DBParametroServico.CarregaAK1(Me, nTipoParametro, nCodCentral, nCodServico, nCodHospital, Trans)) Then
            Return True
        Else
            'Try to find in general PS (without HOSP)
            If nCodCentral.HasValue And nCodServico.HasValue And nCodHospital.HasValue Then
                ' A service-wide row stands in for the hospital. CodPS is cleared so the object no
                ' longer carries that shared row's key, which also makes Remove throw for it, and
                ' CodHospital is set back to the requested hospital.
                If CBool(DBParametroServico.CarregaAK1(Me, nTipoParametro, nCodCentral, nCodServico, Nothing, Trans)) Then
                    CodPS = Nothing
                    CodHospital = nCodHospital
                    Return True
                End If
            End If
            ' Reached also when nCodHospital is Nothing, so with only Central and Servico given,
            ' the lookup goes straight to the general row.
            If nCodCentral.HasValue And nCodServico.HasValue Then
                ' After the general row is read, all three requested codes are written back. The
                ' object then reports the caller's scope, and the Central, Hospital and
                ' ServicoApoio getters resolve those codes instead of whatever the general row
                ' held.
                If CBool(DBParametroServico.CarregaAK1(Me, nTipoParametro, Nothing, Nothing, Nothing, Trans)) Then
                    CodPS = Nothing
                    CodCentral = nCodCentral
                    CodServico = nCodServico
                    CodHospital = nCodHospital
                    Return True
                End If
            End If
            Return False
        End If
    End Function
    ''' <summary>
    ''' Shared loaders that build objects or fill a caller-supplied list from a filter; nMaxReg and
    ''' Trans are passed to the data layer unchanged.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroParametroServico, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOParametroServico()
        Return DBParametroServico.CarregaArray(Filtro, nMaxReg, Trans)
    End Function
    ''' <summary>
    ''' Same as CarregaListaAK1Excecao with no exception list, so both routes use one data-layer
    ''' method.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroParametroServico, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBParametroServico.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub
    Public Shared Sub CarregaListaPadrao(ByVal oList As Object, Optional ByVal Trans As Object = Nothing)
        DBParametroServico.CarregaListaPadrao(oList, Trans)
    End Sub
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroParametroServico, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBParametroServico.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub
    '_________________________________________________________  
    '                  _________________________________________ 
    '    Save Method   /_____________________Save Method________\______ 
    '____________________________________________________________________ 
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' In VB, comparing Nothing with String.Empty using = gives True, so an unset name is
        ' rejected the same way as an empty one.
        If _Nome = String.Empty Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmParametrosServicosColNOME")))
        End If
        If Not _TipoParametro.HasValue Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmParametrosServicosColTIPO_PARAMETRO")))
        End If
        If Not _TipoValor.HasValue Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmParametrosServicosColTIPO_VALOR")))
        End If

        ' CHECK VALUES
        If Me.TipoValor.Value = eTiposValor.Bit And (Me.ValorDate.HasValue Or Me.ValorInt.HasValue Or Me.ValorString <> String.Empty) Then
            Throw New ApplicationException("EP: Tipo de Parâmetro Bit contém valores em colunas de outros tipos.")
        End If

        If Me.TipoValor.Value = eTiposValor.Data And (Me.ValorBit.HasValue Or Me.ValorInt.HasValue Or Me.ValorString <> String.Empty) Then
            Throw New ApplicationException("EP: Tipo de Parâmetro Data contém valores em colunas de outros tipos.")
        End If

        If Me.TipoValor.Value = eTiposValor.Inteiro And (Me.ValorDate.HasValue Or Me.ValorBit.HasValue Or Me.ValorString <> String.Empty) Then
            Throw New ApplicationException("EP: Tipo de Parâmetro Inteiro contém valores em colunas de outros tipos.")
        End If

        ' For Varchar only the Bit, Date and Int columns are tested; the string itself may be
        ' empty.
        If Me.TipoValor.Value = eTiposValor.Varchar And (Me.ValorBit.HasValue Or Me.ValorDate.HasValue Or Me.ValorInt.HasValue) Then
            Throw New ApplicationException("EP: Tipo de Parâmetro Varchar contém valores em colunas de outros tipos.")
        End If

        DBParametroServico.Salva(Me, Trans)
    End Sub
    '____________________________________________________________________ 
    '                     _______________________________________________ 
    '    Remove Method   /___________________Remove Method________________\______ 
    '_____________________________________________________________________________ 
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' An object with no CodPS has no stored row to delete, so the call stops before reaching
        ' the data layer. This includes an object filled by a CarregaAK1 fallback.
        If Not Me._CodPS.HasValue Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), TeldeRex.ML.Valor("TabPARAMETROSSingular").ToLower))
        End If
        DBParametroServico.Remove(Me, Trans)
    End Sub
End Class
''' <summary>
''' Outgoing GPS record keyed by CodGE, holding a GpsId and a data payload. By default it reads from
''' and writes to the GPS database rather than Producao.
''' </summary>
Public Class BOGPSEnviar
    '          _/    _/                _/        _/_/_/  _/          
    '     _/_/_/    _/_____/ _/  _/_/  _/_/____  _/    _/_/_/  _/  
    '   _/    _/  _/    _/  _/_/       _/    _/ _/   _/    _/  _/   
    '  _/    _/  _/    _/  _/     _/ _/    _/ _/   _/    _/  _/    
    '   _/_/_/    _/_/_/  _/       _/_/_/ _/   _/_/_/  _/_/_/  _/   
    '_____________________________________________________________ 
    Protected Friend _DefaultDB As eDatabases = eDatabases.GPS
    Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property
    Protected Friend _CodGE As Nullable(Of Integer)
    Public Property CodGE() As Nullable(Of Integer)
        Get
            Return _CodGE
        End Get
        Set(ByVal _Value As Nullable(Of Integer))
            _CodGE = _Value
        End Set
    End Property
    Protected Friend _GpsId As String
    Public Property GpsId() As String
        Get
            Return _GpsId
        End Get
        Set(ByVal value As String)
            ' Limits are enforced in the setter, so an oversized value never reaches the field.
            ' The message text is fixed here rather than taken from the localized texts used by
            ' BOParametroServico.
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format("GpsId só pode aceitar valores de até 100 caracteres. O valor '{0}' não é válido.", value))
            End If
            _GpsId = value
        End Set
    End Property
    Protected Friend _Dados As String
    Public Property Dados() As String
        Get
            Return _Dados
        End Get
        Set(ByVal value As String)
            ' The payload is capped at 1500 characters; Salva also rejects it when it is empty.
            If value.Length > 1500 Then
                Throw New ApplicationException(String.Format("Dados só pode aceitar valores de até 1500 caracteres. O valor '{0}' não é válido.", value))
            End If
            _Dados = value
        End Set
    End Property
    '_________________________________________________________  
    '                                      _____________________ 
    ' M E T H O D s - Set Default Values   _________________\___ 
    '___________________________________________________________ 
    Protected Sub ZeraObjeto()
        ' GpsId and Dados are reset to String.Empty, which Salva still rejects as unfilled, so a
        ' reset object cannot be saved until both are set.
        _CodGE = Nothing
        _GpsId = String.Empty
        _Dados = String.Empty
    End Sub
    '_________________________________________________________  
    '                                      _____________________ 
    '  Database Methods - Loading!         _________________\___ 
    '___________________________________________________________ 
    Public Function Carrega(ByVal Cod As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        ' Loads by CodGE through DBGPSEnviar and returns its result.
        Return DBGPSEnviar.Carrega(Me, Cod, Trans)
    End Function
    Public Shared Function CarregaArray(ByVal Filtro As FiltroGPSEnviar, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOGPSEnviar()
        Return DBGPSEnviar.CarregaArray(Filtro, nMaxReg, Trans)
    End Function
    ''' <summary>
    ''' Returns the filtered rows as a DataTable, not as BOGPSEnviar objects, for callers that bind
    ''' or read columns directly.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroGPSEnviar, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Return DBGPSEnviar.CarregaDT(Filtro, nMaxReg, Trans)
    End Function
    '_________________________________________________________  
    '                  _________________________________________ 
    '    Save Method   /_____________________Save Method________\______ 
    '____________________________________________________________________ 
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' String.IsNullOrEmpty treats Nothing and "" the same, so both required fields must hold
        ' at least one character.
        If String.IsNullOrEmpty(_GpsId) Then
            Throw New ApplicationException("GpsId: Campo obrigatório não preenchido.")
        End If
        If String.IsNullOrEmpty(_Dados) Then
            Throw New ApplicationException("Dados: Campo obrigatório não preenchido.")
        End If

        DBGPSEnviar.Salva(Me, Trans)
    End Sub
    '____________________________________________________________________ 
    '                     _______________________________________________ 
    '    Remove Method   /___________________Remove Method________________\______ 
    '_____________________________________________________________________________ 
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Without CodGE there is no stored row to delete, so the call stops before
        ' DBGPSEnviar.Remove.
        If Not Me._CodGE.HasValue Then
            Throw New ApplicationException("Este gps enviar ainda não foi salvo no banco de dados para poder ser removido.")
        End If
        DBGPSEnviar.Remove(Me, Trans)
    End Sub
End Class ' BOGPSEnviar

''' <summary>
''' GPS command record keyed by CodGC: the target GpsId, the command text, a time and a response. It
''' uses the GPS database by default.
''' </summary>
Public Class BOGPSComando
    '          _/    _/                _/        _/_/_/  _/          
    '     _/_/_/    _/_____/ _/  _/_/  _/_/____  _/    _/_/_/  _/  
    '   _/    _/  _/    _/  _/_/       _/    _/ _/   _/    _/  _/   
    '  _/    _/  _/    _/  _/     _/ _/    _/ _/   _/    _/  _/    
    '   _/_/_/    _/_/_/  _/       _/_/_/ _/   _/_/_/  _/_/_/  _/   
    '_____________________________________________________________ 
    Protected Friend _DefaultDB As eDatabases = eDatabases.GPS
    Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property
    Protected Friend _CodGC As Nullable(Of Integer)
    Public Property CodGC() As Nullable(Of Integer)
        Get
            Return _CodGC
        End Get
        Set(ByVal _Value As Nullable(Of Integer))
            _CodGC = _Value
        End Set
    End Property
    Protected Friend _GpsId As String
    Public Property GpsId() As String
        Get
            Return _GpsId
        End Get
        Set(ByVal value As String)
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format("GpsId só pode aceitar valores de até 100 caracteres. O valor '{0}' não é válido.", value))
            End If
            _GpsId = value
        End Set
    End Property
    Protected Friend _Comando As String
    Public Property Comando() As String
        Get
            Return _Comando
        End Get
        Set(ByVal value As String)
            ' Commands are limited to 50 characters, which is shorter than the 100-character GpsId
            ' and the 1500-character Resposta.
            If value.Length > 50 Then
                Throw New ApplicationException(String.Format("Comando só pode aceitar valores de até 50 caracteres. O valor '{0}' não é válido.", value))
            End If
            _Comando = value
        End Set
    End Property
    ''' <summary>
    ''' Non-nullable Date, so it always holds a value; ZeraObjeto sets it to the current time
    ''' instead of leaving Date.MinValue.
    ''' </summary>
    Protected Friend _Horario As Date
    Public Property Horario() As Date
        Get
            Return _Horario
        End Get
        Set(ByVal value As Date)
            _Horario = value
        End Set
    End Property
    Protected Friend _Resposta As String
    Public Property Resposta() As String
        Get
            Return _Resposta
        End Get
        Set(ByVal value As String)
            ' The response may be up to 1500 characters and may stay empty, since Salva does not
            ' check it.
            If value.Length > 1500 Then
                Throw New ApplicationException(String.Format("Resposta só pode aceitar valores de até 1500 caracteres. O valor '{0}' não é válido.", value))
            End If
            _Resposta = value
        End Set
    End Property
    '_________________________________________________________  
    '                                      _____________________ 
    ' M E T H O D s - Set Default Values   _________________\___ 
    '___________________________________________________________ 
    Protected Sub ZeraObjeto()
        ' Resets the record and stamps Horario with Now(), so the time reflects when the object
        ' was reset unless it is set later.
        _CodGC = Nothing
        _GpsId = String.Empty
        _Comando = String.Empty
        _Resposta = String.Empty
        _Horario = Now()
    End Sub
    '_________________________________________________________  
    '                                      _____________________ 
    '  Database Methods - Loading!         _________________\___ 
    '___________________________________________________________ 
    Public Function Carrega(ByVal Cod As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        ' Loads by CodGC through DBGPSComando and returns its result.
        Return DBGPSComando.Carrega(Me, Cod, Trans)
    End Function
    Public Shared Function CarregaArray(ByVal Filtro As FiltroGPSComando, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOGPSComando()
        Return DBGPSComando.CarregaArray(Filtro, nMaxReg, Trans)
    End Function
    Public Shared Function CarregaDT(ByVal Filtro As FiltroGPSComando, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        ' Returns the filtered command rows as a DataTable rather than as objects.
        Return DBGPSComando.CarregaDT(Filtro, nMaxReg, Trans)
    End Function
    '_________________________________________________________  
    '                  _________________________________________ 
    '    Save Method   /_____________________Save Method________\______ 
    '____________________________________________________________________ 
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' Only GpsId and Comando are required. Horario always has a value, and Resposta is not
        ' checked.
        If String.IsNullOrEmpty(_GpsId) Then
            Throw New ApplicationException("GpsId: Campo obrigatório não preenchido.")
        End If
        If String.IsNullOrEmpty(_Comando) Then
            Throw New ApplicationException("Comando: Campo obrigatório não preenchido.")
        End If

        DBGPSComando.Salva(Me, Trans)
    End Sub
    '____________________________________________________________________ 
    '                     _______________________________________________ 
    '    Remove Method   /___________________Remove Method________________\______ 
    '_____________________________________________________________________________ 
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Without CodGC the command was never stored, so the call stops before
        ' DBGPSComando.Remove.
        If Not Me._CodGC.HasValue Then
            Throw New ApplicationException("Este gps comando ainda não foi salvo no banco de dados para poder ser removido.")
        End If
        DBGPSComando.Remove(Me, Trans)
    End Sub
End Class ' BOGPSComando
