' Holds one team record with its keys, names, device identifiers and GPS data, and fills,
' validates and persists it through the shared DBEquipe routines. Related records (base, central,
' events, team type, vehicle, support service) are built lazily by read-only properties, cached in
' the _ref fields, and dropped by LimpaReferencias whenever a load replaces the keys. Salva checks
' required fields and cross-record uniqueness before writing, and the shared helpers wrap list and
' table queries, retry deadlocked reads, and close urgency and selection events inside one
' transaction. A background thread started by BeginUpdates polls the row's timestamp and raises
' OnUpdate until EndUpdates clears its flag.
Imports SAPHPBO
Imports System.Text
Imports System.Text.RegularExpressions
Imports TeldeRex
<Serializable()> _
   Public Class BOEquipe

       Public Const EquipeAtual As String = "*"
       ''' <summary>
       ''' Database that every lazily built reference object is pointed at before it loads, so a
       ''' team read from another database resolves its related records there too.
       ''' </summary>
       Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
       Protected Friend _CellPhone As String
       Protected Friend _CodBase As Integer?
       Protected Friend _refCodBase As BOBase
       Protected Friend _CodCentral As Integer?
       Protected Friend _refCodCentral As BOCentral
       Protected Friend _CodEquipe As Integer?

       Protected Friend _CodEvento As Integer?
       Protected Friend _refCodEvento As BOEvento
       Protected Friend _CodEventoUrgencia As Integer?
       Protected Friend _refCodEventoUrgencia As BOEvento
       Protected Friend _CodTipoEquipe As Integer?
       Protected Friend _refCodTipoEquipe As BOTipoEquipe
       Protected Friend _CodVeiculo As Integer?
       Protected Friend _refCodVeiculo As BOVeiculo
       Protected Friend _MissionID As Integer?
       Protected Friend _Nome As String
       Protected Friend _FcmRegistrationId As String
       Protected Friend _GcmRegistrationId As String
       Protected Friend _Situacao As Integer?
       Protected Friend _Tstamp As Integer?
       Protected Friend _URL As String
       Protected Friend _CodServicoApoio As Integer?
       Protected Friend _refCodServicoApoio As BOServicoApoio
       Protected Friend _GPSId As String
       Protected Friend _GPSIP As String
       Protected Friend _Cnes As String
       ''' <summary>
       ''' Latitude and longitude have no setters in this class and are only filled by the data
       ''' layer or cleared by ZeraObjeto.
       ''' </summary>
       Protected Friend _GPSLat As Single
       Public SaveAs As Boolean = False
       Public GPSIdAnt As String = String.Empty

       ''' <summary>
       ''' Public face of the flag declared below; the property name and the field name differ, but
       ''' they read and write the same value.
       ''' </summary>
       Public Property DesabilitadoPorFaltaDeTurnos As Boolean
           Get
               Return _DesabilitadoPorFaltaDeTurnosOuPessoas
           End Get
           Set(ByVal value As Boolean)
               _DesabilitadoPorFaltaDeTurnosOuPessoas = value
           End Set
       End Property
       Protected Friend _DesabilitadoPorFaltaDeTurnosOuPessoas As Boolean = False
       Protected Friend _GPSLong As Single
       ''' <summary>
       ''' Starts True; LiberaUrgencia and LiberaEquipe set it False before saving, and the value
       ''' travels with the object into DBEquipe.Salva.
       ''' </summary>
       Protected Friend _SalvarHistorico As Boolean = True
       Protected Friend _DescricaoEvento As String
       Protected Friend _CodEventoSelecao As Integer?
       Protected Friend _refCodEventoSelecao As BOEvento
       Protected Friend _SaphMovelSistema As Integer?
       Public Property CurrentDB As eDatabases
           Get
               Return Me._DefaultDB
           End Get
           Set(ByVal value As eDatabases)
               Me._DefaultDB = value
           End Set
       End Property
       Public Property CellPhone As String
           Get
               Return _CellPhone
           End Get
           Set(ByVal value As String)
               ' Every length-checked string setter reads value.Length first, so assigning Nothing
               ' throws before the check; callers pass String.Empty for "no value", as ZeraObjeto
               ' does.
               If value.Length > 15 Then
                   Throw New System.ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEquipesColCELLPHONE"), "15", value))
               End If
               _CellPhone = value
           End Set
       End Property
       Public Property CodBase As Integer?
           Get
               Return _CodBase
           End Get
           Set(ByVal value As Integer?)
               _CodBase = value
           End Set
       End Property
       ''' <summary>
       ''' Lazy accessor: the cached object is reused only while both keys have values and match;
       ''' otherwise it is reloaded, or replaced by an empty object when the team has no key.
       ''' </summary>
       Public ReadOnly Property Base() As BOBase
           Get
               Dim Carrega As Boolean = False
               If _refCodBase Is Nothing Then
                   _refCodBase = New BOBase
                   _refCodBase.CurrentDB = _DefaultDB
                   Carrega = True
               End If
               ' The three checks only run while Carrega is still False, so a freshly created
               ' object always goes to the load step below.
               If Carrega = False And Not _CodBase.HasValue Then Carrega = True
               If Carrega = False And Not _refCodBase.CodBase.HasValue Then Carrega = True
               If Carrega = False Then
                   ' Example: _CodBase is 7 and the cached base still holds 3, so the base is
                   ' reloaded with key 7; if both are 7 the cached object is returned untouched.
                   If _refCodBase.CodBase.Value <> _CodBase.Value Then
                       Carrega = True
                   End If
               End If
               If Carrega = True Then
                   ' A team with no base key gets a blank object instead of Nothing, so callers
                   ' such as ToString can read its members without a null check.
                   If Not _CodBase.HasValue Then
                       _refCodBase = New BOBase
                       _refCodBase.CurrentDB = _DefaultDB
                   Else
                       _refCodBase.CurrentDB = _DefaultDB
                       _refCodBase.Carrega(_CodBase.Value, Nothing)
                   End If
               End If
               Return _refCodBase
           End Get
       End Property
       Public Property CodCentral As Integer?
           Get
               Return _CodCentral
           End Get
           Set(ByVal value As Integer?)
               _CodCentral = value
           End Set
       End Property
       ''' <summary>
       ''' Same caching rule as Base, keyed on _CodCentral.
       ''' </summary>
       Public ReadOnly Property Central() As BOCentral
           Get
               Dim Carrega As Boolean = False
               If _refCodCentral Is Nothing Then
                   _refCodCentral = New BOCentral
                   _refCodCentral.CurrentDB = _DefaultDB
                   Carrega = True
               End If
               If Carrega = False And Not _CodCentral.HasValue Then Carrega = True
               If Carrega = False And Not _refCodCentral.CodCentral.HasValue Then Carrega = True
               If Carrega = False Then
                   If _refCodCentral.CodCentral.Value <> _CodCentral.Value Then
                       Carrega = True
                   End If
               End If
               If Carrega = True Then
                   If Not _CodCentral.HasValue Then
                       _refCodCentral = New BOCentral
                       _refCodCentral.CurrentDB = _DefaultDB
                   Else
                       _refCodCentral.CurrentDB = _DefaultDB
                       _refCodCentral.Carrega(_CodCentral.Value, Nothing)
                   End If
               End If
               Return _refCodCentral
           End Get
       End Property
       Public Property CodEquipe As Integer?
           Get
               Return _CodEquipe
           End Get
           Set(ByVal value As Integer?)
               _CodEquipe = value
           End Set
       End Property


       Public Property CodEvento As Integer?
           Get
               Return _CodEvento
           End Get
           Set(ByVal value As Integer?)
               _CodEvento = value
           End Set
       End Property
       ''' <summary>
       ''' Same caching rule as Base; BOEvento.Carrega takes an extra trailing argument, passed as
       ''' Nothing here.
       ''' </summary>
       Public ReadOnly Property Evento() As BOEvento
           Get
               Dim Carrega As Boolean = False
               If _refCodEvento Is Nothing Then
                   _refCodEvento = New BOEvento
                   _refCodEvento.CurrentDB = _DefaultDB
                   Carrega = True
               End If
               If Carrega = False And Not _CodEvento.HasValue Then Carrega = True
               If Carrega = False And Not _refCodEvento.CodEvento.HasValue Then Carrega = True
               If Carrega = False Then
                   If _refCodEvento.CodEvento.Value <> _CodEvento.Value Then
                       Carrega = True
                   End If
               End If
               If Carrega = True Then
                   If Not _CodEvento.HasValue Then
                       _refCodEvento = New BOEvento
                       _refCodEvento.CurrentDB = _DefaultDB
                   Else
                       _refCodEvento.CurrentDB = _DefaultDB
                       _refCodEvento.Carrega(_CodEvento.Value, Nothing, Nothing)
                   End If
               End If
               Return _refCodEvento
           End Get
       End Property
       Public Property CodEventoUrgencia As Integer?
           Get
               Return _CodEventoUrgencia
           End Get
           Set(ByVal value As Integer?)
               _CodEventoUrgencia = value
           End Set
       End Property
       ''' <summary>
       ''' Uses the BOEvento type like Evento but keeps its own cache field, so the urgency event
       ''' and the current event never overwrite each other.
       ''' </summary>
       Public ReadOnly Property EventoUrgencia() As BOEvento
           Get
               Dim Carrega As Boolean = False
               If _refCodEventoUrgencia Is Nothing Then
                   _refCodEventoUrgencia = New BOEvento
                   _refCodEventoUrgencia.CurrentDB = _DefaultDB
                   Carrega = True
               End If
               If Carrega = False And Not _CodEventoUrgencia.HasValue Then Carrega = True
               If Carrega = False And Not _refCodEventoUrgencia.CodEvento.HasValue Then Carrega = True
               If Carrega = False Then
                   If _refCodEventoUrgencia.CodEvento.Value <> _CodEventoUrgencia.Value Then
                       Carrega = True
                   End If
               End If
               If Carrega = True Then
                   If Not _CodEventoUrgencia.HasValue Then
                       _refCodEventoUrgencia = New BOEvento
                       _refCodEventoUrgencia.CurrentDB = _DefaultDB
                   Else
                       _refCodEventoUrgencia.CurrentDB = _DefaultDB
                       _refCodEventoUrgencia.Carrega(_CodEventoUrgencia.Value, Nothing, Nothing)
                   End If
               End If
               Return _refCodEventoUrgencia
           End Get
       End Property
       Public Property CodTipoEquipe As Integer?
           Get
               Return _CodTipoEquipe
           End Get
           Set(ByVal value As Integer?)
               _CodTipoEquipe = value
           End Set
       End Property
       ''' <summary>
       ''' Same caching rule as Base; TipoEquipe is read by ToString and EquipeResponsavel.
       ''' </summary>
       Public ReadOnly Property TipoEquipe() As BOTipoEquipe
           Get
               Dim Carrega As Boolean = False
               If _refCodTipoEquipe Is Nothing Then
                   _refCodTipoEquipe = New BOTipoEquipe
                   _refCodTipoEquipe.CurrentDB = _DefaultDB
                   Carrega = True
               End If
               If Carrega = False And Not _CodTipoEquipe.HasValue Then Carrega = True
               If Carrega = False And Not _refCodTipoEquipe.CodTipoEquipe.HasValue Then Carrega = True
               If Carrega = False Then
                   If _refCodTipoEquipe.CodTipoEquipe.Value <> _CodTipoEquipe.Value Then
                       Carrega = True
                   End If
               End If
               If Carrega = True Then
                   If Not _CodTipoEquipe.HasValue Then
                       _refCodTipoEquipe = New BOTipoEquipe
                       _refCodTipoEquipe.CurrentDB = _DefaultDB
                   Else
                       _refCodTipoEquipe.CurrentDB = _DefaultDB
                       _refCodTipoEquipe.Carrega(_CodTipoEquipe.Value, Nothing)
                   End If
               End If
               Return _refCodTipoEquipe
           End Get
       End Property
       Public Property CodVeiculo As Integer?
           Get
               Return _CodVeiculo
           End Get
           Set(ByVal value As Integer?)
               _CodVeiculo = value
           End Set
       End Property
       ''' <summary>
       ''' Same caching rule as Base; Rastreadores reads this reference to find the vehicle's own
       ''' GPS identifier.
       ''' </summary>
       Public ReadOnly Property Veiculo() As BOVeiculo
           Get
               Dim Carrega As Boolean = False
               If _refCodVeiculo Is Nothing Then
                   _refCodVeiculo = New BOVeiculo
                   _refCodVeiculo.CurrentDB = _DefaultDB
                   Carrega = True
               End If
               If Carrega = False And Not _CodVeiculo.HasValue Then Carrega = True
               If Carrega = False And Not _refCodVeiculo.CodVeiculo.HasValue Then Carrega = True
               If Carrega = False Then
                   If _refCodVeiculo.CodVeiculo.Value <> _CodVeiculo.Value Then
                       Carrega = True
                   End If
               End If
               If Carrega = True Then
                   If Not _CodVeiculo.HasValue Then
                       _refCodVeiculo = New BOVeiculo
                       _refCodVeiculo.CurrentDB = _DefaultDB
                   Else
                       _refCodVeiculo.CurrentDB = _DefaultDB
                       _refCodVeiculo.Carrega(_CodVeiculo.Value, Nothing)
                   End If
               End If
               Return _refCodVeiculo
           End Get
       End Property
       Public Property MissionID As Integer?
           Get
               Return _MissionID
           End Get
           Set(ByVal value As Integer?)
               _MissionID = value
           End Set
       End Property
       Public Property Nome As String
           Get
               Return _Nome
           End Get
           Set(ByVal value As String)
               If value.Length > 20 Then
                   Throw New System.ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEquipesColNOME"), "20", value))
               End If
               _Nome = value
           End Set
       End Property

       Public Property GcmRegistrationId As String
           Get
               Return _GcmRegistrationId
           End Get
           Set(ByVal value As String)
               If value.Length > 500 Then
                   Throw New System.ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), "GcmRegistrationId", "500", value))
               End If
               _GcmRegistrationId = value
           End Set
       End Property

       Public Property FcmRegistrationId As String
           Get
               Return _FcmRegistrationId
           End Get
           Set(ByVal value As String)
               If value.Length > 500 Then
                   Throw New System.ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), "FcmRegistrationId", "500", value))
               End If
               _FcmRegistrationId = value
           End Set
       End Property

       Public Property Situacao As Integer?
           Get
               Return _Situacao
           End Get
           Set(ByVal value As Integer?)
               _Situacao = value
           End Set
       End Property
       Public Property Tstamp As Integer?
           Get
               Return _Tstamp
           End Get
           Set(ByVal value As Integer?)
               _Tstamp = value
           End Set
       End Property
       Public Property URL As String
           Get
               Return _URL
           End Get
           Set(ByVal value As String)
               If value.Length > 200 Then
                   Throw New System.ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEquipesColURL"), "200", value))
               End If
               _URL = value
           End Set
       End Property
       Public Property CodServicoApoio As Integer?
           Get
               Return _CodServicoApoio
           End Get
           Set(ByVal value As Integer?)
               _CodServicoApoio = value
           End Set
       End Property
       ''' <summary>
       ''' The cached object's key is read from CodServico, not CodServicoApoio, when comparing it
       ''' with this team's key.
       ''' </summary>
       Public ReadOnly Property ServicoApoio() As BOServicoApoio
           Get
               Dim Carrega As Boolean = False
               If _refCodServicoApoio Is Nothing Then
                   _refCodServicoApoio = New BOServicoApoio
                   _refCodServicoApoio.CurrentDB = _DefaultDB
                   Carrega = True
               End If
               If Carrega = False And Not _CodServicoApoio.HasValue Then Carrega = True
               If Carrega = False And Not _refCodServicoApoio.CodServico.HasValue Then Carrega = True
               If Carrega = False Then
                   If _refCodServicoApoio.CodServico.Value <> _CodServicoApoio.Value Then
                       Carrega = True
                   End If
               End If
               If Carrega = True Then
                   If Not _CodServicoApoio.HasValue Then
                       _refCodServicoApoio = New BOServicoApoio
                       _refCodServicoApoio.CurrentDB = _DefaultDB
                   Else
                       _refCodServicoApoio.CurrentDB = _DefaultDB
                       _refCodServicoApoio.Carrega(_CodServicoApoio.Value, Nothing)
                   End If
               End If
               Return _refCodServicoApoio
           End Get
       End Property
       Public Property GPSId As String
           Get
               Return _GPSId
           End Get
           Set(ByVal value As String)
               If value.Length > 100 Then
                   Throw New System.ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEquipesColGPS"), "100", value))
               End If
               _GPSId = value
           End Set
       End Property
       Public Property GPSIP As String
           Get
               Return _GPSIP
           End Get
           Set(ByVal value As String)
               ' Null or blank input clears the address without logging; anything else is kept
               ' only if it passes every test below, and the field is emptied first so a rejected
               ' value never leaves the old address behind.
               If Not String.IsNullOrWhiteSpace(value) Then
                   _GPSIP = String.Empty
                   If value.Length <= 30 Then
                       Dim expression As String = "^([1-9]|[1-9][0-9]|1[0-9][0-9]|2[0-4][0-9]|25[0-5])(\.([0-9]|[1-9][0-9]|1[0-9][0-9]|2[0-4][0-9]|25[0-5])){3}$"
                       Dim reg As Regex = New Regex(expression)
                       If reg.IsMatch(value, 0) Then
                           Dim blocos As String() = value.Split("."c)
                           If Not (blocos(0) = "192" And blocos(1) = "168") And Not (blocos(0) = "169" And blocos(1) = "254") And Not (blocos(0) = "127" And blocos(1) = "0" And blocos(2) = "0" And blocos(3) = "1") And blocos(0) <> "10" And Not (blocos(0) = "172" And CInt(blocos(1)) >= 16 And CInt(blocos(1)) <= 31) Then
                               _GPSIP = value
                           End If
                       End If
                   End If
                   ' Any non-blank input that ended up rejected, including one over 30 characters,
                   ' is written to the event log with the team name so the discarded address can
                   ' be traced.
                   If String.IsNullOrWhiteSpace(_GPSIP) Then
                       EVTADOR.BOUtil.EventMsg($"Endereço de IP '{value}' descartado para equipe '{_Nome}'.", EventLogEntryType.Information, EVTADOR.BOUtil.eEventID.IP_Incorreto)
                   End If

               Else
                   _GPSIP = String.Empty
               End If
           End Set
       End Property
       Public Property Cnes As String
           Get
               Return _Cnes
           End Get
           Set(ByVal value As String)
               If value.Length > 12 Then
                   Throw New System.ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEquipesCnes"), "12", value))
               End If
               _Cnes = value
           End Set
       End Property
       Public ReadOnly Property GPSLat As Single
           Get
               Return _GPSLat
           End Get
       End Property
       Public ReadOnly Property GPSLong As Single
           Get
               Return _GPSLong
           End Get
       End Property
       Public Property SalvarHistorico As Boolean
           Get
               Return _SalvarHistorico
           End Get
           Set(ByVal value As Boolean)
               _SalvarHistorico = value
           End Set
       End Property
       Public Property DescricaoEvento As String
           Get
               Return _DescricaoEvento
           End Get
           Set(ByVal value As String)
               ' The check allows up to 500 characters; the limit text in the message is a
               ' separate literal.
               If value.Length > 500 Then
                   Throw New System.ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEquipesColDescricaoEvento"), "200", value))
               End If
               _DescricaoEvento = value
           End Set
       End Property
       Public Property CodEventoSelecao As Integer?
           Get
               Return _CodEventoSelecao
           End Get
           Set(ByVal value As Integer?)
               _CodEventoSelecao = value
           End Set
       End Property
       ''' <summary>
       ''' Same caching rule as Evento; LiberaEquipe reads this reference to find which user
       ''' selected the event.
       ''' </summary>
       Public ReadOnly Property EventoSelecao() As BOEvento
           Get
               Dim Carrega As Boolean = False
               If _refCodEventoSelecao Is Nothing Then
                   _refCodEventoSelecao = New BOEvento
                   _refCodEventoSelecao.CurrentDB = _DefaultDB
                   Carrega = True
               End If
               If Carrega = False And Not _CodEventoSelecao.HasValue Then Carrega = True
               If Carrega = False And Not _refCodEventoSelecao.CodEvento.HasValue Then Carrega = True
               If Carrega = False Then
                   If _refCodEventoSelecao.CodEvento.Value <> _CodEventoSelecao.Value Then
                       Carrega = True
                   End If
               End If
               If Carrega = True Then
                   If Not _CodEventoSelecao.HasValue Then
                       _refCodEventoSelecao = New BOEvento
                       _refCodEventoSelecao.CurrentDB = _DefaultDB
                   Else
                       _refCodEventoSelecao.CurrentDB = _DefaultDB
                       _refCodEventoSelecao.Carrega(_CodEventoSelecao.Value, Nothing, Nothing)
                   End If
               End If
               Return _refCodEventoSelecao
           End Get
       End Property
       Public Property SaphMovelSistema As Integer?
           Get
               Return _SaphMovelSistema
           End Get
           Set(ByVal value As Integer?)
               _SaphMovelSistema = value
           End Set
       End Property
       ''' <summary>
       ''' Combines the team's own GPS identifier with its vehicle's; for example, a team with a
       ''' GPSId and a vehicle whose GPSId is blank gives Dispositivo, and both present gives Ambos.
       ''' </summary>
       Public ReadOnly Property Rastreadores As Enumeradores.eRastreadores
           Get
               Dim rState As Enumeradores.eRastreadores = Enumeradores.eRastreadores.Nenhum
               Dim TemGPS As Boolean = If(String.IsNullOrWhiteSpace(Me.GPSId), False, True)
               ' The vehicle is looked up only when CodVeiculo has a value, so a team without a
               ' vehicle never triggers the lazy Veiculo load.
               Dim TemAVL As Boolean = If(Me.CodVeiculo.HasValue, If(String.IsNullOrWhiteSpace(Me.Veiculo.GPSId), False, True), False)
               If Not TemGPS And Not TemAVL Then rState = Enumeradores.eRastreadores.Nenhum
               If Not TemGPS And TemAVL Then rState = Enumeradores.eRastreadores.Veiculo
               If TemGPS And Not TemAVL Then rState = Enumeradores.eRastreadores.Dispositivo
               If TemGPS And TemAVL Then rState = Enumeradores.eRastreadores.Ambos
               Return rState
           End Get
       End Property
       ''' <summary>
       ''' True when a row exists for this team key in the outsourced-team table; the lookup always
       ''' goes to the production database, whatever CurrentDB is, and a team without a key is never
       ''' outsourced.
       ''' </summary>
       Public ReadOnly Property EhEquipeTerceirizada As Boolean
           Get
               If Me.CodEquipe.HasValue Then
                   Dim oTerceirizada As New BOEquipeTerceirizada
                   Return oTerceirizada.CarregaAK1(Me.CodEquipe, Nothing, eDatabases.Producao)
               Else
                   Return False
               End If
           End Get
       End Property
       Private _DataHoraRegistro As Date?
       Public Property DataHoraRegistro As Date?
           Get
               Return _DataHoraRegistro
           End Get
           Set(value As Date?)
               _DataHoraRegistro = value
           End Set
       End Property
       ''' <summary>
       ''' Resets every persisted field and drops cached references; CurrentDB, SalvarHistorico,
       ''' DataHoraRegistro and the disabled flag are left as they are.
       ''' </summary>
       Protected Sub ZeraObjeto()
           _CellPhone = String.Empty
           _CodBase = Nothing
           _CodCentral = Nothing
           _CodEquipe = Nothing

           _CodEvento = Nothing
           _CodEventoUrgencia = Nothing
           _CodTipoEquipe = Nothing
           _CodVeiculo = Nothing
           _MissionID = Nothing
           _Nome = String.Empty
           _GcmRegistrationId = String.Empty
           _FcmRegistrationId = String.Empty
           _Situacao = Nothing
           _Tstamp = Nothing
           _URL = String.Empty
           _CodServicoApoio = Nothing
           _GPSId = String.Empty
           _GPSIP = String.Empty
           _Cnes = String.Empty
           _GPSLat = 0
           _GPSLong = 0

           _CodEventoSelecao = Nothing
           _DescricaoEvento = String.Empty
           _SaphMovelSistema = Nothing
           LimpaReferencias()
       End Sub
       Public Shared Function Valor2Texto(ByVal Cod As Integer) As String
           Return EVTADOR.DBEquipe.Valor2Texto(Cod)
       End Function
       ''' <summary>
       ''' Fills this object from the row with the given key, then clears cached references so the
       ''' lazy properties reload against the new keys.
       ''' </summary>
       Public Function Carrega(ByVal CodEquipe As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
           Carrega = EVTADOR.DBEquipe.Carrega(Me, CodEquipe, Trans)
           LimpaReferencias()
       End Function
       Public Shared Function CarregaArray(ByVal Filtro As EVTADOR.FiltroEquipe, Optional ByVal nMaxReg As Integer = Nothing, Optional ByVal Trans As Object = Nothing) As BOEquipe()
           Return EVTADOR.DBEquipe.CarregaArray(Filtro, nMaxReg, Trans)
       End Function
       Public Function CarregaFiltrado(ByVal filtro As FiltroEquipe, Optional ByVal Trans As Object = Nothing) As Boolean
           CarregaFiltrado = EVTADOR.DBEquipe.CarregaFiltrado(Me, filtro, Trans)
           LimpaReferencias()
       End Function
       ''' <summary>
       ''' Unlike Carrega, these two lookups keep the cached references; the lazy properties still
       ''' reload on first access when a key no longer matches.
       ''' </summary>
       Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
           Return EVTADOR.DBEquipe.CarregaAK1(Me, FiltroNome, Trans)
       End Function
       Public Function CarregaAK2(ByVal FiltroGPSiD As String, Optional ByVal Trans As Object = Nothing) As Boolean
           Return EVTADOR.DBEquipe.CarregaAK2(Me, FiltroGPSiD, Trans)
       End Function
       Public Function CarregaGpsId(ByVal GpsId As String, Optional ByVal Trans As Object = Nothing) As Boolean
           CarregaGpsId = EVTADOR.DBEquipe.CarregaGpsId(Me, GpsId, Trans)
           LimpaReferencias()
       End Function
       Public Function CarregaGpsIdVeiculo(ByVal GpsId As String, Optional ByVal Trans As Object = Nothing) As Boolean
           CarregaGpsIdVeiculo = EVTADOR.DBEquipe.CarregaGpsIdVeiculo(Me, GpsId, Trans)
           LimpaReferencias()
       End Function

       ''' <summary>
       ''' Setting all eight caches to Nothing forces each lazy property to rebuild its object from
       ''' the current key and CurrentDB on next access.
       ''' </summary>
       Private Sub LimpaReferencias()
           _refCodBase = Nothing
           _refCodCentral = Nothing
           _refCodEvento = Nothing
           _refCodEventoUrgencia = Nothing
           _refCodTipoEquipe = Nothing
           _refCodVeiculo = Nothing
           _refCodServicoApoio = Nothing

           _refCodEventoSelecao = Nothing
       End Sub
       ''' <summary>
       ''' Same list load as CarregaListaAK1Excecao with no exception list.
       ''' </summary>
       Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroEquipe, Optional ByVal nMaxReg As Integer = Nothing, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
           EVTADOR.DBEquipe.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
       End Sub
       Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroEquipe, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = Nothing, Optional ByVal Trans As Object = Nothing)
           EVTADOR.DBEquipe.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, eDatabases.Producao)
       End Sub
       ''' <summary>
       ''' Reads the attention-category rule once, caches it in a Static shared across all calls,
       ''' and retries the query on deadlock when the caller supplies no transaction.
       ''' </summary>
       Public Shared Function CarregaDTMovimentacao(ByVal Filtro As EVTADOR.FiltroEquipe, Optional ByVal nMaxReg As Integer = Nothing, Optional ByVal Trans As Object = Nothing) As DataTable
           Static regraCatAtencao As Boolean?
           Dim oPar As New BOParametro
           ' The parameter row is read only on the first call; a missing row, a null bit or a
           ' False bit all settle the cached value to False, so later calls never re-read it.
           If regraCatAtencao Is Nothing Then
               If oPar.CarregaAK1(eParametros.CategoriasAtencaoUtilizar, Nothing, Trans) Then
                   If oPar.ValorBit.HasValue Then
                       If oPar.ValorBit.Value = True Then
                           regraCatAtencao = True
                       End If
                   End If
               End If
               If regraCatAtencao Is Nothing Then regraCatAtencao = False  'Se falhar vai como false
           End If
           If Trans Is Nothing Then
               ' Five attempts in all: each deadlock lowers the count (4, 3, 2, 1) and waits 100
               ' ms, and the fifth failure reaches 0 and is rethrown.
               Dim retryCount As Integer = 5
retry:
               Try
                   CarregaDTMovimentacao = EVTADOR.DBEquipe.CarregaDTMovimentacao(regraCatAtencao.Value, Filtro, nMaxReg, Trans)
               Catch ex As System.Exception
                   ' A deadlock is detected by searching the full exception text in upper case, so
                   ' a deadlock wrapped in an inner exception is also retried; every other error
                   ' is rethrown at once.
                   If ex.ToString.ToUpper.Contains("DEADLOCK") Then
                       retryCount -= 1
                       If retryCount <= 0 Then Throw
                       Threading.Thread.Sleep(100)
                       GoTo retry
                   Else
                       Throw
                   End If
               End Try
           Else
               ' Inside a caller's transaction the query runs once and any failure, deadlock
               ' included, goes straight back to the caller.
               CarregaDTMovimentacao = EVTADOR.DBEquipe.CarregaDTMovimentacao(regraCatAtencao.Value, Filtro, nMaxReg, Trans)
           End If
       End Function
       Public Shared Function CarregaDT(ByVal Filtro As EVTADOR.FiltroEquipe, Optional ByVal nMaxReg As Integer = Nothing, Optional ByVal Trans As Object = Nothing) As DataTable
           Return EVTADOR.DBEquipe.CarregaDT(Filtro, nMaxReg, Trans)
       End Function
       Public Shared Function CarregaLista(ByVal Filtro As EVTADOR.FiltroEquipe, Optional ByVal nMaxReg As Integer = Nothing, Optional ByVal Trans As Object = Nothing) As List(Of BOEquipe)
           Return EVTADOR.DBEquipe.CarregaLista(Filtro, nMaxReg, Trans)
       End Function

       Public Shared Function CarregaEquipesStatusTablet(ByVal Filtro As EVTADOR.FiltroEquipe, Optional ByVal nMaxReg As Integer = Nothing, Optional ByVal Trans As Object = Nothing) As DataTable
           Return EVTADOR.DBEquipe.CarregaDTEquipesStatusTablet(Filtro, nMaxReg, Trans)
       End Function

       ''' <summary>
       ''' Joins each team row with the latest GPS reading for its primary or backup GPS identifier
       ''' and keeps the newer reading; teams with no reading for either identifier are left out.
       ''' </summary>
       Public Shared Function CarregaDTGpsIdVeiculo(ByVal Filtro As EVTADOR.FiltroEquipe, Optional ByVal nMaxReg As Integer = Nothing, Optional ByVal Trans As Object = Nothing) As DataTable
           Dim dtTemp As New DataTable
           Try
               Dim Filtro2 As New FiltroGpsUltLeitura
               ' All last-read rows are loaded once and then searched in memory per team with
               ' DataTable.Select, instead of one query per team.
               Dim dt2 As DataTable = BOGpsUltLeitura.CarregaDTGpsDados(Filtro2, 0, Nothing)
               Dim dt1 As DataTable = EVTADOR.DBEquipe.CarregaDTGpsIdVeiculo(Filtro, nMaxReg, Trans)
               With dtTemp
                   .Columns.Add("COD_BASE", GetType(Integer))
                   .Columns.Add("COD_CENTRAL", GetType(Integer))
                   .Columns.Add("COD_EQUIPE", GetType(Integer))
                   .Columns.Add("COD_EVENTO", GetType(Integer))
                   .Columns.Add("COD_TIPO_EQUIPE", GetType(Integer))
                   .Columns.Add("COD_VEICULO", GetType(Integer))
                   .Columns.Add("MISSION_ID", GetType(Integer))
                   .Columns.Add("NOME", GetType(String))
                   .Columns.Add("SITUACAO", GetType(Integer))
                   .Columns.Add("URL", GetType(String))
                   .Columns.Add("PLACA", GetType(String))
                   .Columns.Add("GPS_ID", GetType(String))
                   .Columns.Add("TIPO_EQUIPE", GetType(String))
                   .Columns.Add("BASE", GetType(String))
                   .Columns.Add("EVENTO", GetType(String))
                   .Columns.Add("GPS_LAT", GetType(Single))
                   .Columns.Add("GPS_LONG", GetType(Single))
                   .Columns.Add("GPS_DH", GetType(Date))
               End With
               For Each row1 As DataRow In dt1.Rows
                   ' Rows without a primary GPS identifier are skipped even when a backup
                   ' identifier is set.
                   If row1.Item("GPS_ID") IsNot DBNull.Value Then
                       Dim s As String
                       ' Single quotes are doubled so an identifier containing a quote still forms
                       ' a valid Select filter string.
                       s = $"GPS_ID = '{row1.Item("GPS_ID").ToString.Replace("'", "''")}' "
                       Dim rowsArray1() As DataRow = dt2.Select(s)
                       Dim rowsArray2() As DataRow = Nothing
                       If row1.Item("GPS_ID_BACKUP") IsNot DBNull.Value Then
                           s = $"GPS_ID = '{row1.Item("GPS_ID_BACKUP").ToString.Replace("'", "''")}' "
                           rowsArray2 = dt2.Select(s)
                       End If
                       Dim newrow As DataRow = Nothing
                       ' And binds tighter than Or, so this reads "primary found, or (backup
                       ' searched and found)"; the row is built only in that case, which matches
                       ' the three branches below.
                       If rowsArray1.Length > 0 Or rowsArray2 IsNot Nothing AndAlso rowsArray2.Length > 0 Then
                           newrow = dtTemp.NewRow
                           newrow.Item("COD_BASE") = row1.Item("COD_BASE")
                           newrow.Item("COD_CENTRAL") = row1.Item("COD_CENTRAL")
                           newrow.Item("COD_EQUIPE") = row1.Item("COD_EQUIPE")
                           newrow.Item("COD_EVENTO") = row1.Item("COD_EVENTO")
                           newrow.Item("COD_TIPO_EQUIPE") = row1.Item("COD_TIPO_EQUIPE")
                           newrow.Item("COD_VEICULO") = row1.Item("COD_VEICULO")
                           newrow.Item("MISSION_ID") = row1.Item("MISSION_ID")
                           newrow.Item("NOME") = row1.Item("NOME")
                           newrow.Item("SITUACAO") = row1.Item("SITUACAO")
                           newrow.Item("URL") = row1.Item("URL")
                           newrow.Item("PLACA") = row1.Item("PLACA")
                           newrow.Item("GPS_ID") = row1.Item("GPS_ID")
                           newrow.Item("TIPO_EQUIPE") = row1.Item("TIPO_EQUIPE")
                           newrow.Item("BASE") = row1.Item("BASE")
                           newrow.Item("EVENTO") = row1.Item("EVENTO")
                       End If
                       If rowsArray1.Length > 0 And (rowsArray2 Is Nothing OrElse rowsArray2.Length = 0) Then
                           newrow.Item("GPS_LAT") = rowsArray1(0).Item("GPS_LAT")
                           newrow.Item("GPS_LONG") = rowsArray1(0).Item("GPS_LONG")
                           newrow.Item("GPS_DH") = rowsArray1(0).Item("GPS_DH")
                       ElseIf rowsArray1.Length = 0 And rowsArray2 IsNot Nothing AndAlso rowsArray2.Length > 0 Then
                           newrow.Item("GPS_LAT") = rowsArray2(0).Item("GPS_LAT")
                           newrow.Item("GPS_LONG") = rowsArray2(0).Item("GPS_LONG")
                           newrow.Item("GPS_DH") = rowsArray2(0).Item("GPS_DH")
                       ElseIf rowsArray1.Length > 0 And rowsArray2 IsNot Nothing AndAlso rowsArray2.Length > 0 Then
                           ' When both identifiers have readings, the strictly later GPS_DH wins;
                           ' e.g. primary at 10:00 and backup at 10:05 gives the backup's
                           ' position, and equal times keep the primary.
                           If rowsArray2(0).Item("GPS_DH") > rowsArray1(0).Item("GPS_DH") Then
                               newrow.Item("GPS_LAT") = rowsArray2(0).Item("GPS_LAT")
                               newrow.Item("GPS_LONG") = rowsArray2(0).Item("GPS_LONG")
                               newrow.Item("GPS_DH") = rowsArray2(0).Item("GPS_DH")
                           Else
                               newrow.Item("GPS_LAT") = rowsArray1(0).Item("GPS_LAT")
                               newrow.Item("GPS_LONG") = rowsArray1(0).Item("GPS_LONG")
                               newrow.Item("GPS_DH") = rowsArray1(0).Item("GPS_DH")
                           End If
                       End If
                       ' Same condition that created newrow, so a row is only added after it was
                       ' built.
                       If rowsArray1.Length > 0 Or rowsArray2 IsNot Nothing AndAlso rowsArray2.Length > 0 Then
                           dtTemp.Rows.Add(newrow)
                       End If
                   End If
               Next
               Return dtTemp
           Catch ex As Exception
               Throw ex
           End Try
       End Function
       Public Shared Function CarregaDTEvento(ByVal Filtro As EVTADOR.FiltroEquipe, Optional ByVal nMaxReg As Integer = Nothing, Optional ByVal Trans As Object = Nothing) As DataTable
           Return EVTADOR.DBEquipe.CarregaDTEvento(Filtro, nMaxReg, Trans)
       End Function
       Public Shared Function CarregaDTIndicador1(ByVal Status As Integer, ByVal Filtro As FiltroEquipe, Optional ByVal nMaxReg As Integer = Nothing, Optional ByVal Trans As Object = Nothing) As DataTable
           Return EVTADOR.DBEquipe.CarregaDTIndicador1(Status, Filtro, nMaxReg, Trans)
       End Function
       Public Sub Salva(Optional ByVal Trans As Object = Nothing)
           Salva(Nothing, Trans)
       End Sub
       ''' <summary>
       ''' Checks run in a fixed order: required fields, the vehicle rules, then GPS uniqueness, and
       ''' only then the write, so a failing check leaves the database untouched.
       ''' </summary>
       Public Sub Salva(ByVal oLog As EVTADOR.BOLogInfo, ByVal Trans As Object)
           ' MissionID defaults to 0 before the required-field checks.
           If Not _MissionID.HasValue Then _MissionID = 0
           If _Nome = String.Empty Then
               Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEquipesColNOME")))
           End If
           If Not _CodTipoEquipe.HasValue Then
               Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEquipesColCOD_TIPO_EQUIPE")))
           End If
           If Not _CodCentral.HasValue Then
               Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEquipesColCOD_CENTRAL")))
           End If
           If Not _CodBase.HasValue Then
               Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEquipesColCOD_BASE")))
           End If
           If Not _Situacao.HasValue Then
               Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEquipesColSITUACAO")))
           End If
           ' Any status other than Inativa needs a vehicle; an inactive team may be saved without
           ' one.
           If _Situacao <> eSituacaoEquipe.Inativa AndAlso Not _CodVeiculo.HasValue Then
               Throw New System.ApplicationException(ML.Valor("WEquipePrecisaDeVeiculo"))
           End If
           If Not _MissionID.HasValue Then
               Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEquipesColMISSION_ID")))
           End If
           Dim oVeiculo As BOVeiculo
           ' The vehicle must not belong to another team, and the loaded vehicle is then passed
           ' through both parameter rules' PodeAssociar checks, which receive the team and the
           ' transaction.
           If _CodVeiculo.HasValue Then
               ExistsVeiculoEquipes(Trans)

               oVeiculo = New BOVeiculo
               oVeiculo.Carrega(Me.CodVeiculo.Value, Trans)

               EVTADOR.Parametros.Parametro128.PodeAssociar(Me, oVeiculo, Trans)
               EVTADOR.Parametros.Parametro129.PodeAssociar(Me, oVeiculo, Trans)
           End If
           Dim od As BODispositivosSemEquipe
           ' A non-empty GPSId must be unused by other teams and by vehicles other than this
           ' team's own; once it is accepted, its entry among devices without a team is removed in
           ' the same transaction.
           If Not String.IsNullOrEmpty(_GPSId) Then

               ExistsGPSIDEquipes(Trans)
               ExistsGPSIVeiculos(Trans)

               od = New BODispositivosSemEquipe
               If od.CarregaAK1(_GPSId, Trans) Then
                   od.Remove(Trans)
               End If
           End If
           ' When an FCM registration id is present the GCM id is blanked, so at most one of the
           ' two push identifiers is stored.
           If Not String.IsNullOrWhiteSpace(Me.FcmRegistrationId) Then
               Me.GcmRegistrationId = String.Empty
           End If
           EVTADOR.DBEquipe.Salva(Me, oLog, Trans)
       End Sub
       ''' <summary>
       ''' Both the key and the timestamp must be present; either missing yields the same "not yet
       ''' saved" message.
       ''' </summary>
       Public Sub Remove(Optional ByVal Trans As Object = Nothing)
           If Not _CodEquipe.HasValue Then
               Throw New System.ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabEQUIPESSingular").ToLower))
           End If

           If Not _Tstamp.HasValue Then
               Throw New System.ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabEQUIPESSingular").ToLower))
           End If

           EVTADOR.DBEquipe.Remove(Me, Trans)
       End Sub
       ''' <summary>
       ''' Reloads the row and compares timestamps; as a side effect this object's fields are
       ''' replaced with the stored values and its references are cleared, and a team without a key
       ''' yields False.
       ''' </summary>
       Public Function IsUpdated(Optional ByVal Trans As Object = Nothing) As Boolean
           Dim oldTstamp As New Nullable(Of Integer)(0)
           If CodEquipe.HasValue Then
               oldTstamp = Tstamp
               Carrega(CodEquipe.Value, Trans)
               If oldTstamp.Equals(Tstamp) Then
                   Return False
               Else
                   Return True
               End If
           End If
       End Function
       Private _Worker As Threading.Thread
       Protected Friend _IsRunning As Boolean = False
       ''' <summary>
       ''' Only one polling thread per object: a second call throws until EndUpdates has cleared
       ''' _Worker.
       ''' </summary>
       Public Sub BeginUpdates()
           If _Worker IsNot Nothing Then
               Throw New ApplicationException("Wn.UpdateEmAndamento")
           End If
           _IsRunning = True
           _Worker = New Threading.Thread(AddressOf CheckUpdates)
           ' A background thread does not keep the process alive, so an unfinished poll loop
           ' cannot block shutdown.
           _Worker.IsBackground = True
           _Worker.Start()
       End Sub
       Private Sub CheckUpdates()
           ' The loop stops when the flag is cleared or when _Worker no longer refers to this
           ' thread, which is what lets EndUpdates followed by BeginUpdates replace the worker.
           Do While _IsRunning = True AndAlso _Worker Is Threading.Thread.CurrentThread
               ' Each poll calls IsUpdated, which reloads this object's fields on the worker
               ' thread before the event fires with the team key.
               If IsUpdated() Then
                   RaiseEvent OnUpdate(CodEquipe)
               End If
               Threading.Thread.Sleep(1000)
           Loop
       End Sub
       ''' <summary>
       ''' Only clears the flag. The worker stops after its current sleep; if BeginUpdates starts a
       ''' new thread meanwhile, the old one still stops, as it is no longer _Worker.
       ''' </summary>
       Public Sub EndUpdates()
           If _IsRunning = True Then
               _IsRunning = False
               ' Clearing _Worker is what allows BeginUpdates to start a new thread afterwards.
               _Worker = Nothing
           End If
       End Sub
       Public Event OnUpdate(ByVal CodEquipe As Integer?)
       ''' <summary>
       ''' Produces "name(type name) base name", e.g. "Team 1(Basic) North"; reading TipoEquipe and
       ''' Base may load both from the database.
       ''' </summary>
       Public Overrides Function ToString() As String
           Dim sb As New StringBuilder
           sb.AppendFormat("{0}({1})", Me.Nome, TipoEquipe.Nome)
           sb.AppendFormat(" {0}", Me.Base.Nome)
           Return sb.ToString
       End Function
       ''' <summary>
       ''' Requires CodEquipe to have a value, since .Value is read directly.
       ''' </summary>
       Public Function UpdateTimstamp(Optional ByVal Trans As Object = Nothing) As Boolean
           Return EVTADOR.DBEquipe.UpdateTS(_CodEquipe.Value, Trans)
       End Function
       ''' <summary>
       ''' True when the team type is set and neither its Apoio nor its Ambulatorial flag is True; a
       ''' null flag counts as False.
       ''' </summary>
       Public Function EquipeResponsavel() As Boolean
           If Me.CodTipoEquipe IsNot Nothing Then
               If (Not Me.TipoEquipe.Apoio.HasValue Or (Me.TipoEquipe.Apoio.HasValue = True And Me.TipoEquipe.Apoio.Value = False)) And (Not Me.TipoEquipe.Ambulatorial.HasValue Or (Me.TipoEquipe.Ambulatorial.HasValue = True And Me.TipoEquipe.Ambulatorial.Value = False)) Then
                   Return True
               End If
           End If
           Return False
       End Function
       ''' <summary>
       ''' Delegates with an empty extra filter.
       ''' </summary>
       Public Shared Sub CarregaNodoEquipes(ByVal oNodoPai As Object, ByVal CodPai As String, ByVal Nivel As Integer?)
           Dim FiltroAdicional = String.Empty
           DBEquipe.CarregaNodoEquipes(oNodoPai, CodPai, Nivel, FiltroAdicional)
       End Sub

       ''' <summary>
       ''' Closes the team's urgency event in its own transaction: appends the end time and reason
       ''' to the event description, clears the team's urgency key and saves both, committing only
       ''' if every step succeeds.
       ''' </summary>
       Public Shared Function LiberaUrgencia(ByVal CodEquipe As Integer, ByVal eMotivoFimUrgencia As eMotivoFimUrgencia) As Boolean
           Dim Trans As Object = Nothing
           Dim oEq As New BOEquipe
           Try
               Trans = DBControl.CriaTransacao(eDatabases.Producao)
               If Not oEq.Carrega(CodEquipe, Trans) Then
                   Throw New System.ApplicationException($"Não foi possível carregar a equipe cod {CodEquipe}")
               End If
               If oEq.CodEventoUrgencia.HasValue Then
                   Dim oEv As New BOEvento
                   Dim hora As DateTime = BOMisc.DataHoraAtual(Nothing, Nothing)
                   ' The current time is taken before the event is loaded and appears in the
                   ' description as short date and short time followed by the reason text.
                   If Not oEv.Carrega(oEq.CodEventoUrgencia.Value, Trans, Nothing) Then
                       Throw New System.ApplicationException($"Não foi possível carregar o evento cod {oEq.CodEventoUrgencia.Value.ToString}")
                   Else
                       oEv.Descricao = $"{oEv.Descricao} Finalizado em {hora.ToShortDateString} {hora.ToShortTimeString} Motivo: {BOMotivoFimUrgencia.Valor2Texto(eMotivoFimUrgencia)}"
                       oEv.Salva(Trans)
                   End If
                   oEq.CodEventoUrgencia = Nothing
                   ' History is turned off for this save, and the team save runs all Salva
                   ' validations, so a team failing them rolls back the event change too.
                   oEq.SalvarHistorico = False
                   oEq.Salva(Trans)
                   DBControl.FinalizaTransacao(Trans, True)
                   Return True
               Else
                   ' No urgency event means nothing to close: the transaction is ended without
                   ' commit and False is returned.
                   DBControl.FinalizaTransacao(Trans, False)
                   Return False
               End If

           Catch ex As Exception
               ' A failure while ending the transaction is swallowed so the original error is what
               ' reaches the caller, wrapped as the inner exception.
               Try
                   DBControl.FinalizaTransacao(Trans, False)
               Catch
               End Try
               Throw New System.ApplicationException("Não foi possível conferir o contato de urgência.", ex)
           End Try
       End Function
       Public Shared Function VerificaEquipeSemMedico(ByVal Funcao As Integer?, Optional ByVal Trans As Object = Nothing) As List(Of Integer)
           Return EVTADOR.DBEquipe.VerificaEquipeSemMedico(Funcao, Trans)
       End Function
       Public Shared Function VerificaEquipePossuiMedico(ByVal CodEquipe As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
           Return EVTADOR.DBEquipe.VerificaEquipePossuiMedico(CodEquipe, Trans)
       End Function
       ''' <summary>
       ''' Clears the team's selection event only when the user who selected it is the given user;
       ''' any other user's selection is left in place.
       ''' </summary>
       Public Shared Sub LiberaEquipe(ByVal CodEquipe As Integer?, ByVal CodUsuario As Integer?, ByVal Trans As Object)
           Dim e As BOEquipe
           If CodEquipe.HasValue Then
               e = New BOEquipe
               If e.Carrega(CodEquipe.Value, Trans) Then
                   If e.CodEventoSelecao.HasValue Then
                       ' CodUsuario and the event's user must both have values when the team has a
                       ' selection event, since .Value is read on each.
                       If e.EventoSelecao.CodUsuario.Value = CodUsuario.Value Then
                           e.CodEventoSelecao = Nothing
                           e.SalvarHistorico = False
                           e.Salva(Trans)
                       End If
                   End If
               End If
           End If
       End Sub
       ''' <summary>
       ''' Any team found with the same GPSId blocks the save when this team is new, or when that
       ''' team is a different one.
       ''' </summary>
       Private Sub ExistsGPSIDEquipes(ByVal Trans As Object)
           'NOTA: O primeiro if retorna a equipe que tem o GPS ID salvado. Caso este retorno seja a propria equipe que está sendo salvada, o gpsId será protegido, se não será bloqueado e relançada a mensagem de erro.
           'CASO: senao, caso seja uma nova equipe e o GPSId esteja sendo salvado, será bloqueado.
           Dim Eqs = CarregaArray(New FiltroEquipe With {.GPSId = Me._GPSId}, Int32.MaxValue, Trans)
           If Eqs.Length > 0 Then
               Dim qy As New List(Of BOEquipe)
               qy.AddRange(Eqs)
               For Each e In qy
                   ' OrElse stops before reading Me._CodEquipe.Value when this team has no key
                   ' yet, so a new team throws on the first match.
                   If Not Me._CodEquipe.HasValue OrElse e.CodEquipe.Value <> Me._CodEquipe.Value Then
                       Throw New System.ApplicationException($"GPS ID está associado na equipe {e.Nome}.")
                   End If
               Next
           End If

       End Sub
       ''' <summary>
       ''' Any vehicle carrying the same GPSId blocks the save unless it is this team's own vehicle.
       ''' </summary>
       Private Sub ExistsGPSIVeiculos(ByVal Trans As Object)
           Dim Veiculos = BOVeiculo.CarregaArray(New FiltroVeiculo With {.GPSId = Me._GPSId}, Int32.MaxValue, Trans)
           If Veiculos.Length > 0 Then
               Dim qy As New List(Of BOVeiculo)
               qy.AddRange(Veiculos)
               For Each e In qy
                   If e.CodVeiculo.Value <> Me._CodVeiculo.Value Then
                       Throw New System.ApplicationException($"GPS ID está associado no veículo {e.Placa}.")
                   End If
               Next
           End If
       End Sub

       ''' <summary>
       ''' A vehicle may belong to only one team: a new team is blocked by any team already using
       ''' it, and a saved team by any team other than itself.
       ''' </summary>
       Private Sub ExistsVeiculoEquipes(ByVal Trans As Object)
           Dim Eqs = CarregaArray(New FiltroEquipe With {.CodVeiculo = New Nullable(Of Integer)(Me._CodVeiculo.Value)}, Int32.MaxValue, Trans)
           If Eqs.Length > 0 Then
               For Each e In Eqs
                   'NOTA: primeira condicional, caso condigam, ou seja, o veículo da equipe é o mesmo da equipe que está sendo salvada e uma nova equipe está sendo salva, não será permitido. Então será relançada uma mensagem e bloqueado o save.
                   If (Me._CodEquipe.HasValue AndAlso e.CodEquipe.Value <> Me._CodEquipe.Value) Or Not Me.CodEquipe.HasValue Then
                       Throw New System.ApplicationException($"Este veículo está associado na equipe {e.Nome}.")
                   End If
               Next
           End If
       End Sub

       ''' <summary>
       ''' Returns a localized message naming the first open patient of this team whose call holds
       ''' more than one patient, or an empty string when none does; CodEquipe must have a value.
       ''' </summary>
       Public Function TesteEquipeAguardandoRegulacaoMultipla(ByVal CodChamado As Integer, Optional ByVal trans As Object = Nothing) As String
           Dim qy As New List(Of BOPaciente)(BOPaciente.PacientesAbertosDaEquipe(Me.CodEquipe.Value, CodChamado, trans))
           For Each p As BOPaciente In qy
               If p.CodChamado.HasValue Then
                   ' Counts all patients on that call in the production database; a count of 2 or
                   ' more marks the call as multiple.
                   If BOPaciente.CarregaArray(New FiltroPaciente With {.CodChamado = p.CodChamado}, 0, trans, eDatabases.Producao).Count > 1 Then
                       Return String.Format(ML.Valor("msg.equipeOcupada"), p.Nome, p.CodChamado.Value.ToString)
                   End If
               End If
           Next
           Return String.Empty
       End Function
   End Class
