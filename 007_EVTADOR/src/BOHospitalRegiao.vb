' Business object for one row linking a hospital to a region, with a Referencia flag and a Tstamp.
' It lazily resolves the linked BOHospital and BORegiao from the stored codes and forwards load,
' list, save and remove calls to DBHospitalRegiao. Each reference getter rebuilds or reloads its
' cached object when its code is unset or no longer matches, and Carrega clears both caches after
' loading. Salva requires CodHospital, CodRegiao and Referencia, while Remove requires
' CodHosptailRegiao and Tstamp; either method throws before touching the database when a value is
' missing.
Imports Microsoft.VisualBasic
Imports TeldeRex
Imports TeldeRex.ML
Imports SyleNia.WO
Imports SAPHPBO.PBO

Public Class BOHospitalRegiao
    ''' <summary>
    ''' Copied into BOHospital through CurrentDB and into BORegiao through its Database property
    ''' whenever either is rebuilt or reloaded.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property
    'DBTypeMapping-Start
    'Map Integer
    'DBTypeMapping-End
    Protected Friend _CodHospital As Integer?
    Public Property CodHospital() As Integer?
        Get
            Return _CodHospital
        End Get
        Set(ByVal Value As Integer?)
            _CodHospital = Value
        End Set
    End Property
    Protected Friend _refCodHospital As BOHospital
    Public ReadOnly Property Hospital() As BOHospital
        Get
            ' Load is set when there is no cached object, CodHospital is unset, the cached
            ' hospital has no code, or the two codes differ. Example: CodHospital 12 with a cached
            ' hospital holding 12 returns it as is; changing CodHospital to 15 triggers
            ' Carrega(15) on the same instance.
            Dim Load As Boolean = False
            If (_refCodHospital Is Nothing) Then
                _refCodHospital = New BOHospital()
                _refCodHospital.CurrentDB = _DefaultDB
                Load = True
            End If
            If ((Not Load) And (Not _CodHospital.HasValue)) Then Load = True
            If ((Not Load) And (Not _refCodHospital.CodHospital.HasValue)) Then Load = True
            If (Not Load) Then
                If (_refCodHospital.CodHospital.Value <> _CodHospital.Value) Then Load = True
            End If
            If (Load) Then
                ' An unset code gives a new, blank BOHospital on every read rather than a load.
                If (Not _CodHospital.HasValue) Then
                    _refCodHospital = New BOHospital()
                    _refCodHospital.CurrentDB = _DefaultDB
                Else
                    _refCodHospital.CurrentDB = _DefaultDB
                    _refCodHospital.Carrega(_CodHospital.Value)
                End If
            End If
            Return _refCodHospital
        End Get
    End Property
    'DBTypeMapping-Start
    'Map Integer
    'DBTypeMapping-End
    Protected Friend _CodHosptailRegiao As Integer?
    Public Property CodHosptailRegiao() As Integer?
        Get
            Return _CodHosptailRegiao
        End Get
        Set(ByVal Value As Integer?)
            _CodHosptailRegiao = Value
        End Set
    End Property
    'DBTypeMapping-Start
    'Map Integer
    'DBTypeMapping-End
    Protected Friend _CodRegiao As Integer?
    Public Property CodRegiao() As Integer?
        Get
            Return _CodRegiao
        End Get
        Set(ByVal Value As Integer?)
            _CodRegiao = Value
        End Set
    End Property
    Protected Friend _refCodRegiao As BORegiao
    Public ReadOnly Property Regiao() As BORegiao
        Get
            ' Uses the same decision steps as Hospital, keyed on _CodRegiao, except that BORegiao
            ' receives the database through Database instead of CurrentDB.
            Dim Load As Boolean = False
            If (_refCodRegiao Is Nothing) Then
                _refCodRegiao = New BORegiao()
                _refCodRegiao.Database = _DefaultDB
                Load = True
            End If
            If ((Not Load) And (Not _CodRegiao.HasValue)) Then Load = True
            If ((Not Load) And (Not _refCodRegiao.CodRegiao.HasValue)) Then Load = True
            If (Not Load) Then
                If (_refCodRegiao.CodRegiao.Value <> _CodRegiao.Value) Then Load = True
            End If
            If (Load) Then
                If (Not _CodRegiao.HasValue) Then
                    _refCodRegiao = New BORegiao()
                    _refCodRegiao.Database = _DefaultDB
                Else
                    ' The database is reassigned just before Carrega, so a CurrentDB change on
                    ' this object takes effect only at the next reload, not on a cached region
                    ' whose code still matches.
                    _refCodRegiao.Database = _DefaultDB
                    _refCodRegiao.Carrega(_CodRegiao.Value)
                End If
            End If
            Return _refCodRegiao
        End Get
    End Property
    Protected Friend _Referencia As Boolean?
    Public Property Referencia() As Boolean?
        Get
            Return _Referencia
        End Get
        Set(ByVal Value As Boolean?)
            _Referencia = Value
        End Set
    End Property
    'DBTypeMapping-Start
    'Map Integer
    'DBTypeMapping-End
    Protected Friend _Tstamp As Integer?
    Public Property Tstamp() As Integer?
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Integer?)
            _Tstamp = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets every column and both cached references to Nothing, forcing the Hospital and Regiao
    ''' getters to rebuild.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodHospital = Nothing
        _refCodHospital = Nothing
        _CodHosptailRegiao = Nothing
        _CodRegiao = Nothing
        _refCodRegiao = Nothing
        _Referencia = Nothing
        _Tstamp = Nothing
    End Sub
    ''' <summary>
    ''' Returns DBHospitalRegiao.Carrega's result and then drops both references, so they are
    ''' re-resolved from the freshly loaded codes.
    ''' </summary>
    Public Function Carrega(ByVal CodHosptailRegiao As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Carrega = DBHospitalRegiao.Carrega(Me, CodHosptailRegiao, Trans)
        _refCodHospital = Nothing
        _refCodRegiao = Nothing
    End Function
    ''' <summary>
    ''' Looks the row up by the CodHospital and CodRegiao pair. The cached references are kept, but
    ''' each getter reloads if its code no longer matches.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodHospital As Integer?, ByVal CodRegiao As Integer?, Optional ByVal Trans As Object = Nothing) As Boolean
        CarregaAK1 = DBHospitalRegiao.CarregaAK1(Me, CodHospital, CodRegiao, Trans)
    End Function

    ''' <summary>
    ''' Delegates to the exception-list variant with Nothing in place of oExceptionList.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroHospitalRegiao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBHospitalRegiao.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroHospitalRegiao, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBHospitalRegiao.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' Dentro, Filtro and nMaxReg pass unchanged to DBHospitalRegiao, which decides how they
    ''' restrict the rows put into oList.
    ''' </summary>
    Public Shared Sub CarregaListaFKCodHospital(ByVal oList As Object, ByVal CodHospital As Integer?, ByVal Dentro As Boolean, ByVal Filtro As FiltroHospitalRegiao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBHospitalRegiao.CarregaListaFKCodHospital(oList, CodHospital, Dentro, Filtro, nMaxReg, Trans)
    End Sub
    Public Shared Sub CarregaListaFKCodRegiao(ByVal oList As Object, ByVal CodRegiao As Integer?, ByVal Dentro As Boolean, ByVal Filtro As FiltroHospitalRegiao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBHospitalRegiao.CarregaListaFKCodRegiao(oList, CodRegiao, Dentro, Filtro, nMaxReg, Trans)
    End Sub


    ''' <summary>
    ''' Passes oList with the parent code to the DB layer; no transaction can be supplied to these
    ''' list savers.
    ''' </summary>
    Public Shared Sub SalvaListaCodHospital(ByVal oList As Object, ByVal CodHospital As Integer?)
        DBHospitalRegiao.SalvaListaCodHospital(oList, CodHospital)
    End Sub
    Public Shared Sub SalvaListaCodRegiao(ByVal oList As Object, ByVal CodRegiao As Integer?)
        DBHospitalRegiao.SalvaListaCodRegiao(oList, CodRegiao)
    End Sub

    ''' <summary>
    ''' Validation stops at the first missing field, in the order hospital, region, Referencia. The
    ''' message is built with String.Format from two ML.Valor results, and DBHospitalRegiao.Salva is
    ''' only called once all three fields are set.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Not _CodHospital.HasValue Then
            Throw New ApplicationException(System.String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmHospitaisRegioesColCOD_HOSPITAL")))
        End If
        If Not _CodRegiao.HasValue Then
            Throw New ApplicationException(System.String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmHospitaisRegioesColCOD_REGIAO")))
        End If
        If Not _Referencia.HasValue Then
            Throw New ApplicationException(System.String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmHospitaisRegioesColREFERENCIA")))
        End If

        DBHospitalRegiao.Salva(Me, Trans)
    End Sub
    ''' <summary>
    ''' CodHosptailRegiao and Tstamp must both be set; either one missing produces the same
    ''' formatted exception.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Not _CodHosptailRegiao.HasValue Then
            Throw New ApplicationException(System.String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabHOSPITAIS_REGIOESSingular").ToLower))
        End If
        If Not _Tstamp.HasValue Then
            Throw New ApplicationException(System.String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabHOSPITAIS_REGIOESSingular").ToLower))
        End If
        DBHospitalRegiao.Remove(Me, Trans)
    End Sub

End Class
