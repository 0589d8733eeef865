' Business object for one row that links a specialty to a hospital, holding nullable column values
' plus an Eh24hs flag and a Tstamp. It lazily resolves the linked BOEspecialidade and BOHospital
' from the stored codes and forwards load, list, save, remove and validation calls to the shared
' DBHospitalEspecialidade routines. Each reference getter rebuilds or reloads its cached object
' whenever the stored code is missing or no longer matches. Carrega drops both caches after
' loading. Salva and Remove check their required fields and throw ApplicationException before any
' database call is made.
Imports Microsoft.VisualBasic
Imports TeldeRex
Imports TeldeRex.ML
Imports SyleNia.WO
Imports SAPHPBO.PBO

Public Class BOHospitalEspecialidade
    ''' <summary>
    ''' Database selector that is copied into the referenced BOEspecialidade and BOHospital each
    ''' time they are created or reloaded; it defaults to Producao.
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
    Protected Friend _CodEspecialidade As Integer?
    Public Property CodEspecialidade() As Integer?
        Get
            Return _CodEspecialidade
        End Get
        Set(ByVal Value As Integer?)
            _CodEspecialidade = Value
        End Set
    End Property
    ''' <summary>
    ''' Cached specialty object, kept between reads only while its own CodEspecialidade matches
    ''' _CodEspecialidade.
    ''' </summary>
    Protected Friend _refCodEspecialidade As BOEspecialidade
    Public ReadOnly Property Especialidade() As BOEspecialidade
        Get
            ' Load becomes True in fixed steps: no cached object, no local code, no code on the
            ' cached object, or codes that differ. Example: _CodEspecialidade is 5 and the cached
            ' object holds 5, so it is returned untouched; after CodEspecialidade is set to 7, the
            ' codes differ and Carrega(7) refreshes the same instance.
            Dim Load As Boolean = False
            If (_refCodEspecialidade Is Nothing) Then
                _refCodEspecialidade = New BOEspecialidade()
                _refCodEspecialidade.CurrentDB = _DefaultDB
                Load = True
            End If
            If ((Not Load) And (Not _CodEspecialidade.HasValue)) Then Load = True
            If ((Not Load) And (Not _refCodEspecialidade.CodEspecialidade.HasValue)) Then Load = True
            If (Not Load) Then
                ' This point is reached only when both codes have values, so reading .Value cannot
                ' throw here.
                If (_refCodEspecialidade.CodEspecialidade.Value <> _CodEspecialidade.Value) Then Load = True
            End If
            If (Load) Then
                ' With no code set, every read hands back a fresh, empty BOEspecialidade instead
                ' of loading one.
                If (Not _CodEspecialidade.HasValue) Then
                    _refCodEspecialidade = New BOEspecialidade()
                    _refCodEspecialidade.CurrentDB = _DefaultDB
                Else
                    ' CurrentDB is reapplied before Carrega, so a database change on this object
                    ' reaches the reference at its next reload; a cached object whose code still
                    ' matches keeps its earlier database.
                    _refCodEspecialidade.CurrentDB = _DefaultDB
                    _refCodEspecialidade.Carrega(_CodEspecialidade.Value)
                End If
            End If
            Return _refCodEspecialidade
        End Get
    End Property
    'DBTypeMapping-Start
    'Map Integer
    'DBTypeMapping-End
    Protected Friend _CodHospEspecialidade As Integer?
    Public Property CodHospEspecialidade() As Integer?
        Get
            Return _CodHospEspecialidade
        End Get
        Set(ByVal Value As Integer?)
            _CodHospEspecialidade = Value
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
    ''' <summary>
    ''' Follows the same decision steps as Especialidade, keyed on _CodHospital. An unset code
    ''' yields a new, blank BOHospital on each read, and a changed code reloads the cached instance
    ''' through Carrega.
    ''' </summary>
    Public ReadOnly Property Hospital() As BOHospital
        Get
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
    Protected Friend _Eh24hs As Boolean?
    Public Property Eh24hs() As Boolean?
        Get
            Return _Eh24hs
        End Get
        Set(ByVal Value As Boolean?)
            _Eh24hs = Value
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
    ''' Clears every column and both cached references, so the next Especialidade or Hospital read
    ''' rebuilds them from scratch.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodEspecialidade = Nothing
        _refCodEspecialidade = Nothing
        _CodHospEspecialidade = Nothing
        _CodHospital = Nothing
        _refCodHospital = Nothing
        _Eh24hs = Nothing
        _Tstamp = Nothing
    End Sub
    ''' <summary>
    ''' Returns the DB layer's result. Both references are dropped whether or not the load succeeds,
    ''' so they are rebuilt from the newly loaded codes on next access.
    ''' </summary>
    Public Function Carrega(ByVal CodHospEspecialidade As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Carrega = DBHospitalEspecialidade.Carrega(Me, CodHospEspecialidade, Trans)
        _refCodEspecialidade = Nothing
        _refCodHospital = Nothing
    End Function
    ''' <summary>
    ''' Loads by the CodEspecialidade and CodHospital pair. Unlike Carrega, it leaves the cached
    ''' references in place; the getters still discard them if the loaded codes no longer match.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodEspecialidade As Integer?, ByVal CodHospital As Integer?, Optional ByVal Trans As Object = Nothing) As Boolean
        CarregaAK1 = DBHospitalEspecialidade.CarregaAK1(Me, CodEspecialidade, CodHospital, Trans)
    End Function

    ''' <summary>
    ''' Same as CarregaListaAK1Excecao but passes Nothing as the exception list.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroHospitalEspecialidade, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBHospitalEspecialidade.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroHospitalEspecialidade, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBHospitalEspecialidade.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' Dentro, Filtro and nMaxReg go unchanged to DBHospitalEspecialidade, which decides their
    ''' effect.
    ''' </summary>
    Public Shared Sub CarregaListaFKCodHospital(ByVal oList As Object, ByVal CodHospital As Integer?, ByVal Dentro As Boolean, ByVal Filtro As FiltroHospitalEspecialidade, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBHospitalEspecialidade.CarregaListaFKCodHospital(oList, CodHospital, Dentro, Filtro, nMaxReg, Trans)
    End Sub
    Public Shared Sub CarregaListaFKCodEspecialidade(ByVal oList As Object, ByVal CodEspecialidade As Integer?, ByVal Dentro As Boolean, ByVal Filtro As FiltroHospitalEspecialidade, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBHospitalEspecialidade.CarregaListaFKCodEspecialidade(oList, CodEspecialidade, Dentro, Filtro, nMaxReg, Trans)
    End Sub


    ''' <summary>
    ''' Hands oList and the parent hospital code to the DB layer; unlike the loaders, these list
    ''' savers take no transaction argument.
    ''' </summary>
    Public Shared Sub SalvaListaCodHospital(ByVal oList As Object, ByVal CodHospital As Integer?)
        DBHospitalEspecialidade.SalvaListaCodHospital(oList, CodHospital)
    End Sub
    Public Shared Sub SalvaListaCodEspecialidade(ByVal oList As Object, ByVal CodEspecialidade As Integer?)
        DBHospitalEspecialidade.SalvaListaCodEspecialidade(oList, CodEspecialidade)
    End Sub

    ''' <summary>
    ''' The database is chosen here by the UseDB argument rather than by any instance's CurrentDB.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroHospitalEspecialidade, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOHospitalEspecialidade()
        CarregaArray = DBHospitalEspecialidade.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function
    ''' <summary>
    ''' Checks specialty, hospital and Eh24hs in that order and throws for the first one missing, so
    ''' DBHospitalEspecialidade.Salva is never reached with those unset. CodHospEspecialidade and
    ''' Tstamp are not required here.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Not _CodEspecialidade.HasValue Then
            Throw New ApplicationException(System.String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmHospitaisEspecialidadesColCOD_ESPECIALIDADE")))
        End If
        If Not _CodHospital.HasValue Then
            Throw New ApplicationException(System.String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmHospitaisEspecialidadesColCOD_HOSPITAL")))
        End If
        If Not _Eh24hs.HasValue Then
            Throw New ApplicationException(System.String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmHospitaisEspecialidadesColEH24HS")))
        End If
        DBHospitalEspecialidade.Salva(Me, Trans)
    End Sub
    ''' <summary>
    ''' Both CodHospEspecialidade and Tstamp must have values, and either one missing raises the
    ''' same formatted message.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Not _CodHospEspecialidade.HasValue Then
            Throw New ApplicationException(System.String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabHOSPITAIS_ESPECIALIDADESSingular").ToLower))
        End If
        If Not _Tstamp.HasValue Then
            Throw New ApplicationException(System.String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabHOSPITAIS_ESPECIALIDADESSingular").ToLower))
        End If
        DBHospitalEspecialidade.Remove(Me, Trans)
    End Sub

    ''' <summary>
    ''' sEspecialidade and sTipoSocorro are ByRef, so the DB routine can write text back to the
    ''' caller alongside the Boolean result.
    ''' </summary>
    Public Shared Function ValidaHospitalEspecialidade(CodHospital As Integer,
                                                       CodTS As Integer,
                                                       ByRef sEspecialidade As String,
                                                       ByRef sTipoSocorro As String,
                                                       Optional ByVal Trans As Object = Nothing) As Boolean
        ValidaHospitalEspecialidade = DBHospitalEspecialidade.ValidaHospitalEspecialidade(CodHospital, CodTS, sEspecialidade, sTipoSocorro, Trans)
    End Function
End Class
