' Holds one record made of a weekday, a start time, an end time and the key of a
' BOHospitalEspecialidade. Loading, saving, removal and list filling are all delegated to
' DBHorarioEspecialidade. Fields are nullable so that an unset value can be told apart from zero,
' and Salva and Remove check them before calling the data layer. The related
' BOHospitalEspecialidade is fetched lazily and cached; Carrega drops that cache so the next read
' reloads it. CurrentDB is passed on to that related object.
Imports TeldeRex

Public Class BOHorarioEspecialidade


    ''' <summary>
    ''' Database choice handed to the lazily loaded related object. It defaults to Producao and is
    ''' left untouched by ZeraObjeto.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    ''' <summary>
    ''' Record key; Remove refuses to run while it is empty.
    ''' </summary>
    Protected Friend _CodHorarioEspec? As Integer
    Public Property CodHorarioEspec() As Integer?
        Get
            Return _CodHorarioEspec
        End Get
        Set(ByVal Value As Integer?)
            _CodHorarioEspec = Value
        End Set
    End Property

    Protected Friend _CodHospEspecialidade? As Integer
    Public Property CodHospEspecialidade() As Integer?
        Get
            Return _CodHospEspecialidade
        End Get
        Set(ByVal Value As Integer?)
            _CodHospEspecialidade = Value
        End Set
    End Property
    ''' <summary>
    ''' Cache behind HospitalEspecialidade, checked against _CodHospEspecialidade on every read.
    ''' </summary>
    Protected Friend _refCodHospEspecialidade As BOHospitalEspecialidade
    Public ReadOnly Property HospitalEspecialidade() As BOHospitalEspecialidade
        Get
            ' A reload happens when the cache was just created, when either key is empty, or when
            ' the cached key differs from _CodHospEspecialidade. For example, a cache loaded for 5
            ' followed by setting the key to 7 triggers Carrega(7).
            Dim DeveCarregar As Boolean = False
            If _refCodHospEspecialidade Is Nothing Then
                _refCodHospEspecialidade = New BOHospitalEspecialidade()
                _refCodHospEspecialidade.CurrentDB = _DefaultDB
                DeveCarregar = True
            End If
            If Not DeveCarregar And Not _CodHospEspecialidade.HasValue Then DeveCarregar = True
            If Not DeveCarregar And Not _refCodHospEspecialidade.CodHospEspecialidade.HasValue Then DeveCarregar = True
            If Not DeveCarregar Then
                If _refCodHospEspecialidade.CodHospEspecialidade.Value <> _CodHospEspecialidade.Value Then DeveCarregar = True
            End If
            If DeveCarregar Then
                ' With no key there is nothing to load, so a fresh empty object is returned. It is
                ' rebuilt on every read for as long as the key stays empty.
                If Not _CodHospEspecialidade.HasValue Then
                    _refCodHospEspecialidade = New BOHospitalEspecialidade()
                    _refCodHospEspecialidade.CurrentDB = _DefaultDB
                Else
                    ' CurrentDB is copied again before loading, so a database change made on this
                    ' object after the cache was created still takes effect.
                    _refCodHospEspecialidade.CurrentDB = _DefaultDB
                    _refCodHospEspecialidade.Carrega(_CodHospEspecialidade.Value, Nothing)
                End If
            End If
            Return _refCodHospEspecialidade
        End Get
    End Property

    Protected Friend _DiaSemana? As Integer
    Public Property DiaSemana() As Integer?
        Get
            Return _DiaSemana
        End Get
        Set(ByVal Value As Integer?)
            _DiaSemana = Value
        End Set
    End Property

    Protected Friend _HoraFim? As Date
    Public Property HoraFim() As Date?
        Get
            Return _HoraFim
        End Get
        Set(ByVal Value As Date?)
            _HoraFim = Value
        End Set
    End Property

    Protected Friend _HoraInicio? As Date
    Public Property HoraInicio() As Date?
        Get
            Return _HoraInicio
        End Get
        Set(ByVal Value As Date?)
            _HoraInicio = Value
        End Set
    End Property

    ''' <summary>
    ''' Remove checks this value, together with the key, before it will run.
    ''' </summary>
    Protected Friend _Tstamp? As Integer
    Public Property Tstamp() As Integer?
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Integer?)
            _Tstamp = Value
        End Set
    End Property

    ''' <summary>
    ''' Clears every field except the database choice, including the cached related object.
    ''' </summary>
    Protected Sub ZeraObjeto()

        _CodHorarioEspec = Nothing
        _CodHospEspecialidade = Nothing
        _refCodHospEspecialidade = Nothing
        _DiaSemana = Nothing
        _HoraFim = Nothing
        _HoraInicio = Nothing
        _Tstamp = Nothing
    End Sub

    ''' <summary>
    ''' The cache is dropped after loading because the loaded key may differ, which forces the next
    ''' HospitalEspecialidade read to reload. The result is whatever DBHorarioEspecialidade.Carrega
    ''' reports.
    ''' </summary>
    Public Function Carrega(ByVal CodHorarioEspec As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim ret As Boolean = DBHorarioEspecialidade.Carrega(Me, CodHorarioEspec, Trans)
        _refCodHospEspecialidade = Nothing
        Return ret
    End Function

    ''' <summary>
    ''' nMaxReg, Trans and UseDB pass straight through to the data layer.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroHorarioEspecialidade, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOHorarioEspecialidade()
        Return DBHorarioEspecialidade.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function

    ''' <summary>
    ''' Weekday, end time and start time are required and are checked in that order before anything
    ''' is written. Each missing one raises an ApplicationException with a localized message naming
    ''' the column. Start and end are not compared with each other here.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Not _DiaSemana.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmHorariosEspecialidadesColDIA_SEMANA")))
        If Not _HoraFim.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmHorariosEspecialidadesColHORA_FIM")))
        If Not _HoraInicio.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmHorariosEspecialidadesColHORA_INICIO")))

        DBHorarioEspecialidade.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' Both the key and Tstamp must be set, which means the object carries a stored record.
    ''' Otherwise the same localized "not yet saved" message is raised.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Not _CodHorarioEspec.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabHORARIOS_ESPECIALIDADESSingular").ToLower))
        If Not _Tstamp.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabHORARIOS_ESPECIALIDADESSingular").ToLower))

        DBHorarioEspecialidade.Remove(Me, Trans)
    End Sub

    ''' <summary>
    ''' Fills the given list control with the records that belong to one hospital specialty key.
    ''' </summary>
    Public Shared Sub CarregaListView(ByRef lv As Object, ByVal CodHospitalEspecialidade As Integer, Optional ByVal Trans As Object = Nothing)
        DBHorarioEspecialidade.CarregaListView(lv, CodHospitalEspecialidade, Trans)
    End Sub
End Class
