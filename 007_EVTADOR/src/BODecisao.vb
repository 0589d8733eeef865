' Holds one decision record about a patient within a call, with a nullable field per stored value
' and, for each foreign code, a cached related business object that the read-only getters load on
' demand. Reading, saving, deleting and every list or report query go through DBDecisao, while
' Salva and Remove check required fields first. The shared workflow methods open a DBControl
' transaction or take one from the caller and chain loads and saves of calls, patients, teams,
' progress records and events through it, committing only at the end. The shared strings
' sCodCondutas and sDescCondutas pass a selected protocol list from
' CarregaProtocoloCondutasSelecionados to SalvaListaCondutas, so those two must run in that order.
Imports SAPHPBO.Enumeradores
Imports System.Text
Imports System.data
Imports EVTADOR.Eventos
Imports TeldeRex
Imports EVTADOR.Medidores
Imports EVTADOR.Programacao

''' <summary>
''' Implementing IComparable lets arrays and lists of decisions be sorted by Datahora through
''' CompareTo, with undated decisions placed first.
''' </summary>
Public Class BODecisao
    Implements IComparable

    ''' <summary>
    ''' Database handed to every related object that the lazy getters create or reload; it starts as
    ''' Producao and can be changed through CurrentDB.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Protected Friend _CienteViewer As Nullable(Of DateTime)
    ''' <summary>
    ''' Each _CodX field holds a foreign key, and its _refCodX partner caches the object loaded for
    ''' that key. The getter rebuilds or reloads the cache whenever the two no longer match, so
    ''' assigning a new code needs no manual cache reset.
    ''' </summary>
    Protected Friend _CodCid10 As Nullable(Of Integer)
    Protected Friend _refCodCid10 As BOCid10
    Protected Friend _CodConsciencia As Nullable(Of Integer)
    ''' <summary>
    ''' The four BOQuestionario caches (consciousness, exposure, pulse and airways) are separate
    ''' instances, so loading one never replaces another even though they share a type.
    ''' </summary>
    Protected Friend _refCodConsciencia As BOQuestionario
    Protected Friend _CodDecisao As Nullable(Of Integer)
    Protected Friend _CodEquipe As Nullable(Of Integer)
    Protected Friend _refCodEquipe As BOEquipe
    Protected Friend _CodExposicao As Nullable(Of Integer)
    Protected Friend _refCodExposicao As BOQuestionario
    Protected Friend _CodHospitalDestino As Nullable(Of Integer)
    Protected Friend _refCodHospitalDestino As BOHospital
    Protected Friend _CodIncidente As Nullable(Of Integer)
    Protected Friend _refCodIncidente As BOIncidente
    Protected Friend _CodIncidenteLocal As Nullable(Of Integer)
    Protected Friend _refCodIncidenteLocal As BOIncidenteLocal
    Protected Friend _CodLigacao As Nullable(Of Integer)
    Protected Friend _refCodLigacao As BOLigacao
    Protected Friend _CodLocal As Nullable(Of Integer)
    Protected Friend _refCodLocal As BOLocal
    Protected Friend _CodMotivoTransporte As Nullable(Of Integer)
    Protected Friend _refCodMotivoTransporte As BOMotivoTransporte
    Protected Friend _CodPaciente As Nullable(Of Integer)
    Protected Friend _refCodPaciente As BOPaciente
    Protected Friend _CodPulso As Nullable(Of Integer)
    Protected Friend _refCodPulso As BOQuestionario
    Protected Friend _CodTptran As Nullable(Of Integer)
    Protected Friend _refCodTptran As BOTipoTransporte
    Protected Friend _CodTs As Nullable(Of Integer)
    Protected Friend _refCodTs As BOTipoSocorro
    Protected Friend _CodUsuario As Nullable(Of Integer)
    Protected Friend _refCodUsuario As BOUsuario
    Protected Friend _CodVias As Nullable(Of Integer)
    Protected Friend _refCodVias As BOQuestionario
    Protected Friend _CodigoAcionamento As Nullable(Of Integer)
    Protected Friend _Datahora As Nullable(Of DateTime)
    Protected Friend _DatahoraInicio As Nullable(Of DateTime)
    Protected Friend _Decisao As Nullable(Of Integer)
    ''' <summary>
    ''' Limited to 500 characters by the Descricao setter; ZeraObjeto and CopiaDadosDecisao reset it
    ''' to String.Empty rather than Nothing.
    ''' </summary>
    Protected Friend _Descricao As String
    Protected Friend _DespachoRapido As Nullable(Of Boolean)
    Protected Friend _Gravidade As Nullable(Of Integer)
    Protected Friend _Medicalizado As Nullable(Of Boolean)
    Protected Friend _TempoAcionamento As Nullable(Of Single)
    Protected Friend _TempoAtendimentoLocal As Nullable(Of Single)
    Protected Friend _TempoDecisao As Nullable(Of Single)
    Protected Friend _TempoDeslocamento As Nullable(Of Single)
    Protected Friend _TempoPartida As Nullable(Of Single)
    Protected Friend _TempoResposta As Nullable(Of Single)
    Protected Friend _TextoTsCid10 As String
    Protected Friend _TipoDecisao As Nullable(Of Integer)
    ''' <summary>
    ''' Remove refuses to run unless this and _CodDecisao both have values, so a decision must have
    ''' been loaded or saved before it can be deleted.
    ''' </summary>
    Protected Friend _Tstamp As Nullable(Of Integer)
    Protected Friend _AtivarSaphPcr As Nullable(Of Boolean)
    Protected Friend _CodMotivoManterRegulacao As Nullable(Of Integer)
    Protected Friend _refCodMotivoManterRegulacao As BOMotivoManterRegulacao
    ''' <summary>
    ''' CheckVagaZero and VerificaExistenciaAtributoEmVagaZero test whether the database has a
    ''' column for this value.
    ''' </summary>
    Protected Friend _EmVagaZero As Nullable(Of Boolean)

    Public SaveAs As Boolean = False

    ''' <summary>
    ''' Returns every data field to its empty state. Keys, references, dates, flags and times become
    ''' Nothing, and the two text fields become String.Empty so later Length checks still work.
    ''' _DefaultDB and SaveAs keep their values, so a reset object still loads its related records
    ''' from the same database.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CienteViewer = Nothing
        _CodCid10 = Nothing
        _refCodCid10 = Nothing
        _CodConsciencia = Nothing
        _refCodConsciencia = Nothing
        _CodDecisao = Nothing
        _CodEquipe = Nothing
        _refCodEquipe = Nothing
        _CodExposicao = Nothing
        _refCodExposicao = Nothing
        _CodHospitalDestino = Nothing
        _refCodHospitalDestino = Nothing
        _CodIncidente = Nothing
        _refCodIncidente = Nothing
        _CodIncidenteLocal = Nothing
        _refCodIncidenteLocal = Nothing
        _CodLigacao = Nothing
        _refCodLigacao = Nothing
        _CodLocal = Nothing
        _refCodLocal = Nothing
        _CodMotivoTransporte = Nothing
        _refCodMotivoTransporte = Nothing
        _CodPaciente = Nothing
        _refCodPaciente = Nothing
        _CodPulso = Nothing
        _refCodPulso = Nothing
        _CodTptran = Nothing
        _refCodTptran = Nothing
        _CodTs = Nothing
        _refCodTs = Nothing
        _CodUsuario = Nothing
        _refCodUsuario = Nothing
        _CodVias = Nothing
        _refCodVias = Nothing
        _CodigoAcionamento = Nothing
        _Datahora = Nothing
        _DatahoraInicio = Nothing
        _Decisao = Nothing
        _Descricao = String.Empty
        _DespachoRapido = Nothing
        _Gravidade = Nothing
        _Medicalizado = Nothing
        _TempoAcionamento = Nothing
        _TempoAtendimentoLocal = Nothing
        _TempoDecisao = Nothing
        _TempoDeslocamento = Nothing
        _TempoPartida = Nothing
        _TempoResposta = Nothing
        _TextoTsCid10 = String.Empty
        _TipoDecisao = Nothing
        _Tstamp = Nothing
        _AtivarSaphPcr = Nothing
        _CodMotivoManterRegulacao = Nothing
        _refCodMotivoManterRegulacao = Nothing

        _EmVagaZero = Nothing

    End Sub

    ''' <summary>
    ''' Copied from nothing else in this class; RegistraDecisaoNaoAtribuida always sets it to False
    ''' on the decision it records.
    ''' </summary>
    Public Property AtivarSaphPCR() As Nullable(Of Boolean)
        Get
            Return _AtivarSaphPcr
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            _AtivarSaphPcr = value
        End Set
    End Property

    ''' <summary>
    ''' A new value affects only later lazy loads. The getters assign CurrentDB to a cached object
    ''' only when they create or reload it, so a cached reference whose key still matches keeps the
    ''' database it was loaded from.
    ''' </summary>
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    Public Property CienteViewer() As Nullable(Of DateTime)
        Get
            Return _CienteViewer
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            _CienteViewer = value
        End Set
    End Property

    Public Property CodCid10() As Nullable(Of Integer)
        Get
            Return _CodCid10
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodCid10 = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the CID10 object for _CodCid10 and never returns Nothing. With no code it yields a
    ''' fresh blank object. With a code it reloads whenever the cache is missing, has no key of its
    ''' own, or holds a different key. Example: after CodCid10 changes from 12 to 15, the next read
    ''' sees 12 &lt;&gt; 15 and reloads 15, and later reads reuse it until the code changes again.
    ''' </summary>
    Public ReadOnly Property Cid10() As BOCid10
        Get
            Dim bRecarregar As Boolean = False
            ' First access: create the holder and force the reload step, which then picks a blank
            ' object or a load depending on whether a code is set.
            If _refCodCid10 Is Nothing Then
                _refCodCid10 = New BOCid10
                _refCodCid10.CurrentDB = _DefaultDB
                bRecarregar = True
            End If
            ' With no code there is nothing to compare, so control goes to the reload step, which
            ' swaps in a blank object and drops whatever was cached before.
            If Not bRecarregar And Not _CodCid10.HasValue Then
                bRecarregar = True
            End If
            ' A cached object without its own key was never loaded, or its load left no key, so it
            ' cannot be trusted to match and is reloaded.
            If Not bRecarregar And Not _refCodCid10.CodCid10.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar Then
                ' Both keys exist here, so this is the only test that decides whether a cached
                ' object is stale.
                If _refCodCid10.CodCid10.Value <> _CodCid10.Value Then
                    bRecarregar = True
                End If
            End If
            If bRecarregar Then
                If Not _CodCid10.HasValue Then
                    _refCodCid10 = New BOCid10
                    _refCodCid10.CurrentDB = _DefaultDB
                Else
                    _refCodCid10.CurrentDB = _DefaultDB
                    ' The existing holder is reused and loaded in place. Carrega's result is not
                    ' checked, so if it leaves no key the next read tries again.
                    _refCodCid10.Carrega(_CodCid10.Value, Nothing)
                End If
            End If
            Return _refCodCid10
        End Get
    End Property

    Public Property CodConsciencia() As Nullable(Of Integer)
        Get
            Return _CodConsciencia
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodConsciencia = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy-load rules as Cid10, comparing _CodConsciencia with the cached questionnaire's
    ''' CodQuestionario.
    ''' </summary>
    Public ReadOnly Property Questionario() As BOQuestionario
        Get
            Dim bRecarregar As Boolean = False
            If _refCodConsciencia Is Nothing Then
                _refCodConsciencia = New BOQuestionario
                _refCodConsciencia.CurrentDB = _DefaultDB
                bRecarregar = True
            End If
            If Not bRecarregar And Not _CodConsciencia.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar And Not _refCodConsciencia.CodQuestionario.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar Then
                If _refCodConsciencia.CodQuestionario.Value <> _CodConsciencia.Value Then
                    bRecarregar = True
                End If
            End If
            If bRecarregar Then
                If Not _CodConsciencia.HasValue Then
                    _refCodConsciencia = New BOQuestionario
                    _refCodConsciencia.CurrentDB = _DefaultDB
                Else
                    _refCodConsciencia.CurrentDB = _DefaultDB
                    _refCodConsciencia.Carrega(_CodConsciencia.Value, Nothing)
                End If
            End If
            Return _refCodConsciencia
        End Get
    End Property

    Public Property CodDecisao() As Nullable(Of Integer)
        Get
            Return _CodDecisao
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodDecisao = value
        End Set
    End Property

    Public Property CodEquipe() As Nullable(Of Integer)
        Get
            Return _CodEquipe
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodEquipe = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy-load rules as Cid10, comparing _CodEquipe with the cached team's CodEquipe.
    ''' </summary>
    Public ReadOnly Property Equipe() As BOEquipe
        Get
            Dim bRecarregar As Boolean = False
            If _refCodEquipe Is Nothing Then
                _refCodEquipe = New BOEquipe
                _refCodEquipe.CurrentDB = _DefaultDB
                bRecarregar = True
            End If
            If Not bRecarregar And Not _CodEquipe.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar And Not _refCodEquipe.CodEquipe.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar Then
                If _refCodEquipe.CodEquipe.Value <> _CodEquipe.Value Then
                    bRecarregar = True
                End If
            End If
            If bRecarregar Then
                If Not _CodEquipe.HasValue Then
                    _refCodEquipe = New BOEquipe
                    _refCodEquipe.CurrentDB = _DefaultDB
                Else
                    _refCodEquipe.CurrentDB = _DefaultDB
                    _refCodEquipe.Carrega(_CodEquipe.Value, Nothing)
                End If
            End If
            Return _refCodEquipe
        End Get
    End Property

    Public Property CodExposicao() As Nullable(Of Integer)
        Get
            Return _CodExposicao
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodExposicao = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy-load rules as Cid10, using its own cache (_refCodExposicao) keyed by _CodExposicao
    ''' against CodQuestionario.
    ''' </summary>
    Public ReadOnly Property QuestionarioExposicao() As BOQuestionario
        Get
            Dim bRecarregar As Boolean = False
            If _refCodExposicao Is Nothing Then
                _refCodExposicao = New BOQuestionario
                _refCodExposicao.CurrentDB = _DefaultDB
                bRecarregar = True
            End If
            If Not bRecarregar And Not _CodExposicao.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar And Not _refCodExposicao.CodQuestionario.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar Then
                If _refCodExposicao.CodQuestionario.Value <> _CodExposicao.Value Then
                    bRecarregar = True
                End If
            End If
            If bRecarregar Then
                If Not _CodExposicao.HasValue Then
                    _refCodExposicao = New BOQuestionario
                    _refCodExposicao.CurrentDB = _DefaultDB
                Else
                    _refCodExposicao.CurrentDB = _DefaultDB
                    _refCodExposicao.Carrega(_CodExposicao.Value, Nothing)
                End If
            End If
            Return _refCodExposicao
        End Get
    End Property

    Public Property CodHospitalDestino() As Nullable(Of Integer)
        Get
            Return _CodHospitalDestino
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodHospitalDestino = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy-load rules as Cid10, comparing _CodHospitalDestino with the cached hospital's
    ''' CodHospital. Ciente reads CodHospitalDestino directly rather than through this getter.
    ''' </summary>
    Public ReadOnly Property HospitalDestino() As BOHospital
        Get
            Dim bRecarregar As Boolean = False
            If _refCodHospitalDestino Is Nothing Then
                _refCodHospitalDestino = New BOHospital
                _refCodHospitalDestino.CurrentDB = _DefaultDB
                bRecarregar = True
            End If
            If Not bRecarregar And Not _CodHospitalDestino.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar And Not _refCodHospitalDestino.CodHospital.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar Then
                If _refCodHospitalDestino.CodHospital.Value <> _CodHospitalDestino.Value Then
                    bRecarregar = True
                End If
            End If
            If bRecarregar Then
                If Not _CodHospitalDestino.HasValue Then
                    _refCodHospitalDestino = New BOHospital
                    _refCodHospitalDestino.CurrentDB = _DefaultDB
                Else
                    _refCodHospitalDestino.CurrentDB = _DefaultDB
                    _refCodHospitalDestino.Carrega(_CodHospitalDestino.Value, Nothing)
                End If
            End If
            Return _refCodHospitalDestino
        End Get
    End Property

    Public Property CodIncidente() As Nullable(Of Integer)
        Get
            Return _CodIncidente
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodIncidente = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy-load rules as Cid10, comparing _CodIncidente with the cached incident's
    ''' CodIncidente.
    ''' </summary>
    Public ReadOnly Property Incidente() As BOIncidente
        Get
            Dim bRecarregar As Boolean = False
            If _refCodIncidente Is Nothing Then
                _refCodIncidente = New BOIncidente
                _refCodIncidente.CurrentDB = _DefaultDB
                bRecarregar = True
            End If
            If Not bRecarregar And Not _CodIncidente.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar And Not _refCodIncidente.CodIncidente.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar Then
                If _refCodIncidente.CodIncidente.Value <> _CodIncidente.Value Then
                    bRecarregar = True
                End If
            End If
            If bRecarregar Then
                If Not _CodIncidente.HasValue Then
                    _refCodIncidente = New BOIncidente
                    _refCodIncidente.CurrentDB = _DefaultDB
                Else
                    _refCodIncidente.CurrentDB = _DefaultDB
                    _refCodIncidente.Carrega(_CodIncidente.Value, Nothing)
                End If
            End If
            Return _refCodIncidente
        End Get
    End Property

    Public Property CodIncidenteLocal() As Nullable(Of Integer)
        Get
            Return _CodIncidenteLocal
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodIncidenteLocal = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy-load rules as Cid10 for the incident-local record. ReguladoLocalmente reads
    ''' TipoConduta through this getter.
    ''' </summary>
    Public ReadOnly Property IncidenteLocal() As BOIncidenteLocal
        Get
            Dim bRecarregar As Boolean = False
            If _refCodIncidenteLocal Is Nothing Then
                _refCodIncidenteLocal = New BOIncidenteLocal
                _refCodIncidenteLocal.CurrentDB = _DefaultDB
                bRecarregar = True
            End If
            If Not bRecarregar And Not _CodIncidenteLocal.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar And Not _refCodIncidenteLocal.CodIncidenteLocal.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar Then
                If _refCodIncidenteLocal.CodIncidenteLocal.Value <> _CodIncidenteLocal.Value Then
                    bRecarregar = True
                End If
            End If
            If bRecarregar Then
                If Not _CodIncidenteLocal.HasValue Then
                    _refCodIncidenteLocal = New BOIncidenteLocal
                    _refCodIncidenteLocal.CurrentDB = _DefaultDB
                Else
                    _refCodIncidenteLocal.CurrentDB = _DefaultDB
                    _refCodIncidenteLocal.Carrega(_CodIncidenteLocal.Value, Nothing)
                End If
            End If
            Return _refCodIncidenteLocal
        End Get
    End Property

    Public Property CodLigacao() As Nullable(Of Integer)
        Get
            Return _CodLigacao
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodLigacao = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy-load rules as Cid10, comparing _CodLigacao with the cached record's CodLigacao.
    ''' </summary>
    Public ReadOnly Property Ligacao() As BOLigacao
        Get
            Dim bRecarregar As Boolean = False
            If _refCodLigacao Is Nothing Then
                _refCodLigacao = New BOLigacao
                _refCodLigacao.CurrentDB = _DefaultDB
                bRecarregar = True
            End If
            If Not bRecarregar And Not _CodLigacao.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar And Not _refCodLigacao.CodLigacao.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar Then
                If _refCodLigacao.CodLigacao.Value <> _CodLigacao.Value Then
                    bRecarregar = True
                End If
            End If
            If bRecarregar Then
                If Not _CodLigacao.HasValue Then
                    _refCodLigacao = New BOLigacao
                    _refCodLigacao.CurrentDB = _DefaultDB
                Else
                    _refCodLigacao.CurrentDB = _DefaultDB
                    _refCodLigacao.Carrega(_CodLigacao.Value, Nothing)
                End If
            End If
            Return _refCodLigacao
        End Get
    End Property

    Public Property CodLocal() As Nullable(Of Integer)
        Get
            Return _CodLocal
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodLocal = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy-load rules as Cid10, but BOLocal.Carrega takes a third argument, passed as
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property Local() As BOLocal
        Get
            Dim bRecarregar As Boolean = False
            If _refCodLocal Is Nothing Then
                _refCodLocal = New BOLocal
                _refCodLocal.CurrentDB = _DefaultDB
                bRecarregar = True
            End If
            If Not bRecarregar And Not _CodLocal.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar And Not _refCodLocal.CodLocal.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar Then
                If _refCodLocal.CodLocal.Value <> _CodLocal.Value Then
                    bRecarregar = True
                End If
            End If
            If bRecarregar Then
                If Not _CodLocal.HasValue Then
                    _refCodLocal = New BOLocal
                    _refCodLocal.CurrentDB = _DefaultDB
                Else
                    _refCodLocal.CurrentDB = _DefaultDB
                    _refCodLocal.Carrega(_CodLocal.Value, Nothing, Nothing)
                End If
            End If
            Return _refCodLocal
        End Get
    End Property

    Public Property CodMotivoTransporte() As Nullable(Of Integer)
        Get
            Return _CodMotivoTransporte
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodMotivoTransporte = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy-load rules as Cid10; the cached transport-reason object exposes its key as
    ''' CodMotran.
    ''' </summary>
    Public ReadOnly Property MotivoTransporte() As BOMotivoTransporte
        Get
            Dim bRecarregar As Boolean = False
            If _refCodMotivoTransporte Is Nothing Then
                _refCodMotivoTransporte = New BOMotivoTransporte
                _refCodMotivoTransporte.CurrentDB = _DefaultDB
                bRecarregar = True
            End If
            If Not bRecarregar And Not _CodMotivoTransporte.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar And Not _refCodMotivoTransporte.CodMotran.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar Then
                If _refCodMotivoTransporte.CodMotran.Value <> _CodMotivoTransporte.Value Then
                    bRecarregar = True
                End If
            End If
            If bRecarregar Then
                If Not _CodMotivoTransporte.HasValue Then
                    _refCodMotivoTransporte = New BOMotivoTransporte
                    _refCodMotivoTransporte.CurrentDB = _DefaultDB
                Else
                    _refCodMotivoTransporte.CurrentDB = _DefaultDB
                    _refCodMotivoTransporte.Carrega(_CodMotivoTransporte.Value, Nothing)
                End If
            End If
            Return _refCodMotivoTransporte
        End Get
    End Property

    Public Property CodPaciente() As Nullable(Of Integer)
        Get
            Return _CodPaciente
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodPaciente = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy-load rules as Cid10. Ciente reads CodChamado from the patient through this getter,
    ''' so the patient load happens outside Ciente's transaction.
    ''' </summary>
    Public ReadOnly Property Paciente() As BOPaciente
        Get
            Dim bRecarregar As Boolean = False
            If _refCodPaciente Is Nothing Then
                _refCodPaciente = New BOPaciente
                _refCodPaciente.CurrentDB = _DefaultDB
                bRecarregar = True
            End If
            If Not bRecarregar And Not _CodPaciente.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar And Not _refCodPaciente.CodPaciente.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar Then
                If _refCodPaciente.CodPaciente.Value <> _CodPaciente.Value Then
                    bRecarregar = True
                End If
            End If
            If bRecarregar Then
                If Not _CodPaciente.HasValue Then
                    _refCodPaciente = New BOPaciente
                    _refCodPaciente.CurrentDB = _DefaultDB
                Else
                    _refCodPaciente.CurrentDB = _DefaultDB
                    _refCodPaciente.Carrega(_CodPaciente.Value, Nothing)
                End If
            End If
            Return _refCodPaciente
        End Get
    End Property

    Public Property CodPulso() As Nullable(Of Integer)
        Get
            Return _CodPulso
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodPulso = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy-load rules as Cid10, with a separate questionnaire cache keyed by _CodPulso.
    ''' </summary>
    Public ReadOnly Property QuestionarioPulso() As BOQuestionario
        Get
            Dim bRecarregar As Boolean = False
            If _refCodPulso Is Nothing Then
                _refCodPulso = New BOQuestionario
                _refCodPulso.CurrentDB = _DefaultDB
                bRecarregar = True
            End If
            If Not bRecarregar And Not _CodPulso.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar And Not _refCodPulso.CodQuestionario.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar Then
                If _refCodPulso.CodQuestionario.Value <> _CodPulso.Value Then
                    bRecarregar = True
                End If
            End If
            If bRecarregar Then
                If Not _CodPulso.HasValue Then
                    _refCodPulso = New BOQuestionario
                    _refCodPulso.CurrentDB = _DefaultDB
                Else
                    _refCodPulso.CurrentDB = _DefaultDB
                    _refCodPulso.Carrega(_CodPulso.Value, Nothing)
                End If
            End If
            Return _refCodPulso
        End Get
    End Property

    Public Property CodTptran() As Nullable(Of Integer)
        Get
            Return _CodTptran
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodTptran = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy-load rules as Cid10, comparing _CodTptran with the cached transport type's
    ''' CodTptran.
    ''' </summary>
    Public ReadOnly Property TipoTransporte() As BOTipoTransporte
        Get
            Dim bRecarregar As Boolean = False
            If _refCodTptran Is Nothing Then
                _refCodTptran = New BOTipoTransporte
                _refCodTptran.CurrentDB = _DefaultDB
                bRecarregar = True
            End If
            If Not bRecarregar And Not _CodTptran.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar And Not _refCodTptran.CodTptran.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar Then
                If _refCodTptran.CodTptran.Value <> _CodTptran.Value Then
                    bRecarregar = True
                End If
            End If
            If bRecarregar Then
                If Not _CodTptran.HasValue Then
                    _refCodTptran = New BOTipoTransporte
                    _refCodTptran.CurrentDB = _DefaultDB
                Else
                    _refCodTptran.CurrentDB = _DefaultDB
                    _refCodTptran.Carrega(_CodTptran.Value, Nothing)
                End If
            End If
            Return _refCodTptran
        End Get
    End Property

    Public Property CodTs() As Nullable(Of Integer)
        Get
            Return _CodTs
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodTs = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy-load rules as Cid10. GeraTextoTsCid10 uses this getter's ToString when CodTs is
    ''' set.
    ''' </summary>
    Public ReadOnly Property TipoSocorro() As BOTipoSocorro
        Get
            Dim bRecarregar As Boolean = False
            If _refCodTs Is Nothing Then
                _refCodTs = New BOTipoSocorro
                _refCodTs.CurrentDB = _DefaultDB
                bRecarregar = True
            End If
            If Not bRecarregar And Not _CodTs.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar And Not _refCodTs.CodTs.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar Then
                If _refCodTs.CodTs.Value <> _CodTs.Value Then
                    bRecarregar = True
                End If
            End If
            If bRecarregar Then
                If Not _CodTs.HasValue Then
                    _refCodTs = New BOTipoSocorro
                    _refCodTs.CurrentDB = _DefaultDB
                Else
                    _refCodTs.CurrentDB = _DefaultDB
                    _refCodTs.Carrega(_CodTs.Value, Nothing)
                End If
            End If
            Return _refCodTs
        End Get
    End Property

    Public Property CodUsuario() As Nullable(Of Integer)
        Get
            Return _CodUsuario
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodUsuario = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy-load rules as Cid10, comparing _CodUsuario with the cached user's CodUsuario.
    ''' </summary>
    Public ReadOnly Property Usuario() As BOUsuario
        Get
            Dim bRecarregar As Boolean = False
            If _refCodUsuario Is Nothing Then
                _refCodUsuario = New BOUsuario
                _refCodUsuario.CurrentDB = _DefaultDB
                bRecarregar = True
            End If
            If Not bRecarregar And Not _CodUsuario.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar And Not _refCodUsuario.CodUsuario.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar Then
                If _refCodUsuario.CodUsuario.Value <> _CodUsuario.Value Then
                    bRecarregar = True
                End If
            End If
            If bRecarregar Then
                If Not _CodUsuario.HasValue Then
                    _refCodUsuario = New BOUsuario
                    _refCodUsuario.CurrentDB = _DefaultDB
                Else
                    _refCodUsuario.CurrentDB = _DefaultDB
                    _refCodUsuario.Carrega(_CodUsuario.Value, Nothing)
                End If
            End If
            Return _refCodUsuario
        End Get
    End Property

    Public Property CodVias() As Nullable(Of Integer)
        Get
            Return _CodVias
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodVias = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy-load rules as Cid10, with a separate questionnaire cache keyed by _CodVias.
    ''' </summary>
    Public ReadOnly Property QuestionarioVias() As BOQuestionario
        Get
            Dim bRecarregar As Boolean = False
            If _refCodVias Is Nothing Then
                _refCodVias = New BOQuestionario
                _refCodVias.CurrentDB = _DefaultDB
                bRecarregar = True
            End If
            If Not bRecarregar And Not _CodVias.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar And Not _refCodVias.CodQuestionario.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar Then
                If _refCodVias.CodQuestionario.Value <> _CodVias.Value Then
                    bRecarregar = True
                End If
            End If
            If bRecarregar Then
                If Not _CodVias.HasValue Then
                    _refCodVias = New BOQuestionario
                    _refCodVias.CurrentDB = _DefaultDB
                Else
                    _refCodVias.CurrentDB = _DefaultDB
                    _refCodVias.Carrega(_CodVias.Value, Nothing)
                End If
            End If
            Return _refCodVias
        End Get
    End Property

    Public Property CodigoAcionamento() As Nullable(Of Integer)
        Get
            Return _CodigoAcionamento
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodigoAcionamento = value
        End Set
    End Property

    Public Property Datahora() As Nullable(Of DateTime)
        Get
            Return _Datahora
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            _Datahora = value
        End Set
    End Property

    Public Property DatahoraInicio() As Nullable(Of DateTime)
        Get
            Return _DatahoraInicio
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            _DatahoraInicio = value
        End Set
    End Property

    Public Property Decisao() As Nullable(Of Integer)
        Get
            Return _Decisao
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _Decisao = value
        End Set
    End Property

    Public Property Descricao() As String
        Get
            Return _Descricao
        End Get
        Set(ByVal value As String)
            ' Up to 500 characters are accepted and 501 throws an ApplicationException. Assigning
            ' Nothing fails on value.Length, so callers pass String.Empty to mean no text.
            If value.Length > 500 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmDecisoesColDESCRICAO"), "500", value))
            End If
            _Descricao = value
        End Set
    End Property

    Public Property DespachoRapido() As Nullable(Of Boolean)
        Get
            Return _DespachoRapido
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            _DespachoRapido = value
        End Set
    End Property

    Public Property Gravidade() As Nullable(Of Integer)
        Get
            Return _Gravidade
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _Gravidade = value
        End Set
    End Property

    Public Property Medicalizado() As Nullable(Of Boolean)
        Get
            Return _Medicalizado
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            _Medicalizado = value
        End Set
    End Property

    Public Property TempoAcionamento() As Nullable(Of Single)
        Get
            Return _TempoAcionamento
        End Get
        Set(ByVal value As Nullable(Of Single))
            _TempoAcionamento = value
        End Set
    End Property

    Public Property TempoAtendimentoLocal() As Nullable(Of Single)
        Get
            Return _TempoAtendimentoLocal
        End Get
        Set(ByVal value As Nullable(Of Single))
            _TempoAtendimentoLocal = value
        End Set
    End Property

    Public Property TempoDecisao() As Nullable(Of Single)
        Get
            Return _TempoDecisao
        End Get
        Set(ByVal value As Nullable(Of Single))
            _TempoDecisao = value
        End Set
    End Property

    Public Property TempoDeslocamento() As Nullable(Of Single)
        Get
            Return _TempoDeslocamento
        End Get
        Set(ByVal value As Nullable(Of Single))
            _TempoDeslocamento = value
        End Set
    End Property

    Public Property TempoPartida() As Nullable(Of Single)
        Get
            Return _TempoPartida
        End Get
        Set(ByVal value As Nullable(Of Single))
            _TempoPartida = value
        End Set
    End Property

    Public Property TempoResposta() As Nullable(Of Single)
        Get
            Return _TempoResposta
        End Get
        Set(ByVal value As Nullable(Of Single))
            _TempoResposta = value
        End Set
    End Property

    Public Property TextoTsCid10() As String
        Get
            Return _TextoTsCid10
        End Get
        Set(ByVal value As String)
            ' Same 500-character limit as Descricao, with a message naming this column. Nothing is
            ' not accepted here either.
            If value.Length > 500 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmDecisoesColTEXTO_TS_CID"), "500", value))
            End If
            _TextoTsCid10 = value
        End Set
    End Property

    Public Property TipoDecisao() As Nullable(Of Integer)
        Get
            Return _TipoDecisao
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _TipoDecisao = value
        End Set
    End Property

    Public Property Tstamp() As Nullable(Of Integer)
        Get
            Return _Tstamp
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _Tstamp = value
        End Set
    End Property

    Public Property CodMotivoManterRegulacao() As Nullable(Of Integer)
        Get
            Return _CodMotivoManterRegulacao
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodMotivoManterRegulacao = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy-load rules as Cid10; the cached object's key is CodMotMReg.
    ''' </summary>
    Public ReadOnly Property MotivoManterRegulacao() As BOMotivoManterRegulacao
        Get
            Dim bRecarregar As Boolean = False
            If _refCodMotivoManterRegulacao Is Nothing Then
                _refCodMotivoManterRegulacao = New BOMotivoManterRegulacao
                _refCodMotivoManterRegulacao.CurrentDB = _DefaultDB
                bRecarregar = True
            End If
            If Not bRecarregar And Not _CodMotivoManterRegulacao.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar And Not _refCodMotivoManterRegulacao.CodMotMReg.HasValue Then
                bRecarregar = True
            End If
            If Not bRecarregar Then
                If _refCodMotivoManterRegulacao.CodMotMReg.Value <> _CodMotivoManterRegulacao.Value Then
                    bRecarregar = True
                End If
            End If
            If bRecarregar Then
                If Not _CodMotivoManterRegulacao.HasValue Then
                    _refCodMotivoManterRegulacao = New BOMotivoManterRegulacao
                    _refCodMotivoManterRegulacao.CurrentDB = _DefaultDB
                Else
                    _refCodMotivoManterRegulacao.CurrentDB = _DefaultDB
                    _refCodMotivoManterRegulacao.Carrega(_CodMotivoManterRegulacao.Value, Nothing)
                End If
            End If
            Return _refCodMotivoManterRegulacao
        End Get
    End Property

    Public Property EmVagaZero() As Nullable(Of Boolean)
        Get
            Return _EmVagaZero
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            _EmVagaZero = value
        End Set
    End Property

    ''' <summary>
    ''' Fills this instance through DBDecisao and then drops every cached related object, even when
    ''' the load returns False. The next read of Paciente, Equipe and the other getters then starts
    ''' from the newly loaded keys instead of objects cached for an earlier record. _DefaultDB is
    ''' not changed here.
    ''' </summary>
    Public Function Carrega(ByVal CodDecisao As Integer, Optional ByVal Trans As Object = Nothing, Optional ByVal oDataBase As Nullable(Of eDatabases) = Nothing) As Boolean

        Dim ret As Boolean


        ' oDataBase is passed through unchanged; when it is Nothing, DBDecisao decides which
        ' database to use.
        ret = DBDecisao.Carrega(Me, CodDecisao, Trans, oDataBase)


        _refCodCid10 = Nothing
        _refCodConsciencia = Nothing
        _refCodEquipe = Nothing
        _refCodExposicao = Nothing
        _refCodHospitalDestino = Nothing
        _refCodIncidente = Nothing
        _refCodIncidenteLocal = Nothing
        _refCodLigacao = Nothing
        _refCodLocal = Nothing
        _refCodMotivoTransporte = Nothing
        _refCodPaciente = Nothing
        _refCodPulso = Nothing
        _refCodTptran = Nothing
        _refCodTs = Nothing
        _refCodUsuario = Nothing
        _refCodVias = Nothing
        _refCodMotivoManterRegulacao = Nothing

        Return ret

    End Function

    ''' <summary>
    ''' Checks the required fields in a fixed order (local, user, date-time, decision, medicalised
    ''' flag) and throws on the first one missing, so only one missing field is reported per call.
    ''' Callers such as AvaliaDecisaoNovoPaciente read CodDecisao right after this call, so they
    ''' rely on the save filling it in.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Not _CodLocal.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmDecisoesColCOD_LOCAL")))
        End If
        If Not _CodUsuario.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmDecisoesColCOD_USUARIO")))
        End If
        If Not _Datahora.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmDecisoesColDATAHORA")))
        End If
        If Not _Decisao.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmDecisoesColDECISAO")))
        End If
        If Not _Medicalizado.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmDecisoesColMEDICALIZADO")))
        End If

        ' The transaction, or Nothing, is passed through, so a caller's surrounding transaction
        ' covers this write.
        DBDecisao.Salva(Me, Trans)


    End Sub

    ''' <summary>
    ''' Deletion needs both the key and Tstamp. Either one missing gives the same not-yet-saved
    ''' message, so the message does not say which one is absent.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Not _CodDecisao.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabDECISOESSingular").ToLower))
        End If
        If Not _Tstamp.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabDECISOESSingular").ToLower))
        End If

        DBDecisao.Remove(Me, Trans)

    End Sub

    ''' <summary>
    ''' Thin shared wrapper over DBDecisao. nMaxReg defaults to 0 and UseDB to Producao; how a limit
    ''' of 0 is applied is left to DBDecisao.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroDecisao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BODecisao()
        Return DBDecisao.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function

    ''' <summary>
    ''' Returns only the decision keys that match the filter, with the same limit and database
    ''' defaults as CarregaArray.
    ''' </summary>
    Public Shared Function CarregaArrayCod(ByVal Filtro As FiltroDecisao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Integer()
        Return DBDecisao.CarregaArrayCod(Filtro, nMaxReg, Trans, UseDB)
    End Function

    ''' <summary>
    ''' Returns the CodLigacao values of matching decisions instead of the decision keys.
    ''' </summary>
    Public Shared Function CarregaArrayCodLigacao(ByVal Filtro As FiltroDecisao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Integer()
        Return DBDecisao.CarregaArrayCodLigacao(Filtro, nMaxReg, Trans, UseDB)
    End Function

    ''' <summary>
    ''' DataTable form of the same query. ReguladoLocalmente reads the cod_decisao and DECISAO
    ''' columns from it, and BuscaTipoDecisao returns it directly.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroDecisao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Return DBDecisao.CarregaDT(Filtro, nMaxReg, Trans, UseDB)
    End Function

    ''' <summary>
    ''' Counts existing intervention-needed-but-no-resources decisions for this instance's patient
    ''' and local, adds one for the decision about to be made, and allows it only while the total
    ''' stays below Limite. Example: Limite 3 with 2 existing rows gives 3 &gt;= 3, so False; with 1
    ''' existing row it gives 2, so True. A Limite of 1 or less always gives False.
    ''' </summary>
    Public Function PermiteSemMeios(ByVal Limite As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        If CarregaDT(New FiltroDecisao With {.CodPaciente = CodPaciente,
                                             .CodLocal = CodLocal,
                                             .Decisao = eDecisoes.IntervencaoNecessariaESemMeios}, Trans:=Trans).Rows.Count + 1 >= Limite Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Decides in three stages whether the patient is treated as locally regulated, and each later
    ''' stage can override the earlier ones. The first stage looks at second-type decisions and the
    ''' call's reason. The second looks only at the latest second-type decision when it keeps
    ''' regulation. The third forces False for a transport call whose origin local has a return
    ''' planned or requested. The result is built only from loads and queries; nothing is saved.
    ''' </summary>
    Public Shared Function ReguladoLocalmente(ByVal CodChamado As Integer, ByVal CodPaciente As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oFiltro As New FiltroDecisao
        Dim dt As DataTable = Nothing
        Dim oDecisao As New BODecisao
        Dim oChamado As New BOChamado
        Dim bRet As Boolean = False

        Try
            oFiltro.CodChamado = CodChamado
            oFiltro.CodPaciente = CodPaciente
            oFiltro.TipoDecisao = eTipoDecisao.Segunda
            dt = CarregaDT(oFiltro, Trans:=Trans)

            ' Row 0 is the first row in whatever order DBDecisao returns. If the query finds rows
            ' but that row fails to load, control falls to the branch used when there are no rows.
            If dt.Rows.Count > 0 AndAlso oDecisao.Carrega(CInt(dt.Rows(0)("cod_decisao")), Trans, Nothing) Then
                ' Transport and other-events calls count as locally regulated as soon as a
                ' second-type decision exists, whatever that decision was.
                If oChamado.Carrega(CodChamado, Trans, Nothing) AndAlso
                    (oChamado.Motivo.Value = eMotivo.Transporte Or oChamado.Motivo.Value = eMotivo.OutrosEventos) Then
                    bRet = True
                ElseIf oDecisao.TipoDecisao.Value = eTipoDecisao.Segunda And Not oDecisao.Decisao.Value = eDecisoes.MantemRegulacao Then
                    bRet = True
                Else
                    ' This loop only ever sets True, so a single row that is not keep-regulation
                    ' is enough, whatever the other rows hold.
                    For Each row As DataRow In dt.Rows
                        If CInt(row("DECISAO")) <> eDecisoes.MantemRegulacao Then
                            bRet = True
                        End If
                    Next
                End If
            Else
                ' With no second-type decision, only the call's reason counts: transport and
                ' other-events give True, and any other reason leaves False.
                If oChamado.Carrega(CodChamado, Trans, Nothing) Then
                    If oChamado.Motivo.Value = eMotivo.Transporte Or oChamado.Motivo.Value = eMotivo.OutrosEventos Then
                        bRet = True
                    End If
                End If
            End If

            ' The same filter object is reused, so chamado, patient and second-type conditions
            ' stay in place and only the latest-decision restriction is added.
            oFiltro.UltimaDecisao = True
            dt = CarregaDT(oFiltro, Trans:=Trans)
            If dt.Rows.Count > 0 AndAlso oDecisao.Carrega(CInt(dt.Rows(0)("cod_decisao")), Trans, Nothing) Then
                ' A latest decision that keeps regulation overrides the first stage. On a
                ' non-transport call the result becomes False; on a transport call it depends on
                ' the incident-local conduct below.
                If oDecisao.TipoDecisao.Value = eTipoDecisao.Segunda And oDecisao.Decisao.Value = eDecisoes.MantemRegulacao Then
                    If oChamado.Carrega(CodChamado, Trans, Nothing) AndAlso oChamado.Motivo.Value = eMotivo.Transporte Then
                        If oDecisao.CodIncidenteLocal.HasValue Then
                            Dim oIncidenteLocal As New BOIncidenteLocal
                            If oIncidenteLocal.Carrega(oDecisao.CodIncidenteLocal.Value, Trans) Then
                                ' Only a CancelaMissao conduct gives False, and any other conduct
                                ' gives True. If the decision has no incident local, or it does
                                ' not load, the first stage's result stands.
                                If oIncidenteLocal.TipoConduta.HasValue AndAlso oDecisao.IncidenteLocal.TipoConduta.Value = eIncidenteLocais.CancelaMissao Then
                                    bRet = False
                                Else
                                    bRet = True
                                End If
                            End If
                        End If
                    Else
                        bRet = False
                    End If
                End If
            End If

            ' Final override for transport calls. Example: the first stage gives True because the
            ' call is transport, but the origin local's Retornar is Previsto, so the function
            ' returns False.
            If oChamado.Carrega(CodChamado, Trans, Nothing) AndAlso oChamado.Motivo.Value = eMotivo.Transporte Then
                Dim oLocal As New BOLocal
                ' oChamado.CodOrigem.Value is read directly, so a transport call must have an
                ' origin local here.
                If oLocal.Carrega(oChamado.CodOrigem.Value, Trans, Nothing) Then
                    If oLocal.Retornar.HasValue AndAlso (oLocal.Retornar.Value = elocalRetorno.Previsto Or oLocal.Retornar.Value = elocalRetorno.Solicitado) Then
                        bRet = False
                    End If
                End If
            End If

            Return bRet

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty table, when the viewer credentials fail, so callers must check
    ''' for Nothing before reading rows. With valid credentials it queries UseDB first. If that
    ''' finds no rows it runs the same query against DataWarehouse and returns that result even when
    ''' it is also empty.
    ''' </summary>
    Public Shared Function CarregaDTViewer(ByVal Usuario As String, ByVal Senha As String, ByVal Filtro As FiltroDecisao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Dim dt As New DataTable

        If Not BOUsuario.ValidaUsuarioViewer(Usuario, Senha) Is Nothing Then
            dt = DBDecisao.CarregaDTViewer(Filtro, nMaxReg, Trans, UseDB)
            If dt.Rows.Count < 1 Then
                UseDB = eDatabases.DataWarehouse
                dt = DBDecisao.CarregaDTViewer(Filtro, nMaxReg, Trans, UseDB)
            End If
            Return dt
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Passes status, team filter, limit and transaction straight to DBDecisao; there is no
    ''' database parameter, so DBDecisao picks the database.
    ''' </summary>
    Public Shared Function CarregaDTIndicador3(ByVal Status As Integer, ByVal Filtro As FiltroEquipe, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Return DBDecisao.CarregaDTIndicador3(Status, Filtro, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' DBDecisao fills _dt, which the caller receives through ByRef. The return value only says
    ''' whether at least one row came back; any exception from the query reaches the caller.
    ''' </summary>
    Public Shared Function CarregaListaPontos(ByVal _dataFiltro As FiltroDecisao, ByRef _dt As DataTable, ByVal lDays As List(Of DayOfWeek), ByVal lTipos As List(Of Integer)) As Boolean
        Try
            DBDecisao.CarregaListaPontos(_dataFiltro, _dt, lDays, lTipos)
            If _dt.Rows.Count > 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            CarregaListaPontos = False
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' The four report wrappers pass their tree-node arguments, code or TS filter, type, limit,
    ''' transaction and database to the DBDecisao method with the same number, and add no logic of
    ''' their own.
    ''' </summary>
    Public Shared Function CarregaDTReport201(ByVal oNodoData As Object, ByVal oNodoLocal As Object, ByVal oNodoTipoSocorro As Object, Optional ByVal TsCod As Integer = 0, Optional ByVal Tipo As Integer = 0, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Return DBDecisao.CarregaDTReport201(oNodoData, oNodoLocal, oNodoTipoSocorro, TsCod, Tipo, nMaxReg, Trans, UseDB)
    End Function

    Public Shared Function CarregaDTReport202(ByVal oNodoData As Object, ByVal oNodoLocal As Object, ByVal oNodoTipoSocorro As Object, Optional ByVal Codigo As Integer = 0, Optional ByVal Tipo As Integer = 0, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Return DBDecisao.CarregaDTReport202(oNodoData, oNodoLocal, oNodoTipoSocorro, Codigo, Tipo, nMaxReg, Trans, UseDB)
    End Function

    Public Shared Function CarregaDTReport203(ByVal oNodoData As Object, ByVal oNodoLocal As Object, ByVal oNodoTipoSocorro As Object, Optional ByVal Codigo As Integer = 0, Optional ByVal Tipo As Integer = 0, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Return DBDecisao.CarregaDTReport203(oNodoData, oNodoLocal, oNodoTipoSocorro, Codigo, Tipo, nMaxReg, Trans, UseDB)
    End Function

    Public Shared Function CarregaDTReport204(ByVal oNodoData As Object, ByVal oNodoLocal As Object, ByVal oNodoTipoSocorro As Object, Optional ByVal Codigo As Integer = 0, Optional ByVal Tipo As Integer = 0, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Return DBDecisao.CarregaDTReport204(oNodoData, oNodoLocal, oNodoTipoSocorro, Codigo, Tipo, nMaxReg, Trans, UseDB)
    End Function

    ''' <summary>
    ''' Creates and records a first decision for a call in one transaction, for the given team and
    ''' user. The steps are: validate the call, team, first patient, progress record and user; save
    ''' the decision; create the travel event from it; point the call at the decision's local and
    ''' set it to mission; update the progress record. Any exception rolls everything back and is
    ''' rethrown as an ApplicationException containing the original exception text.
    ''' </summary>
    Public Shared Sub CriaRegulacaoAutomatica(ByVal CodUsuario As Integer, ByVal CodChamado As Integer, ByVal CodEquipe As Integer)
        Dim trans As Object = Nothing
        Try
            Dim oChamado As New BOChamado
            Dim oEquipe As New BOEquipe
            Dim oDecisao As New BODecisao
            Dim oPaciente As BOPaciente
            Dim oFiltroPaciente As New FiltroPaciente
            Dim oAndamento As New BOAndamento
            Dim agora As DateTime
            Dim oUsuario As New BOUsuario

            ' The transaction is opened before any validation, so a missing call or team also ends
            ' in the rollback in the Catch block.
            trans = DBControl.CriaTransacao(eDatabases.Producao)

            If Not oChamado.Carrega(CodChamado, trans, Nothing) Then
                Throw New ApplicationException(String.Format("Chamado {0} não existe ou não pode ser carregado!", CodChamado.ToString))
            End If
            If Not oEquipe.Carrega(CodEquipe, trans) Then
                Throw New ApplicationException(String.Format("Equipe Cod {0} não existe ou não pode ser carregada!", CodEquipe.ToString))
            End If

            oFiltroPaciente.CodChamado = CodChamado
            ' Patients and the user are loaded without the transaction. Only the first patient
            ' returned is used, and a call with no patients aborts the whole operation.
            Dim pacientes As BOPaciente() = BOPaciente.CarregaArray(oFiltroPaciente, 0, Nothing, eDatabases.Producao)
            If pacientes.Length = 0 Then
                Throw New ApplicationException(String.Format("O chamado {0} não possui pacientes.", CodChamado.ToString))
            End If
            oPaciente = pacientes(0)

            If Not oAndamento.CarregaAK1(oChamado.CodChamado, trans) Then
                Throw New ApplicationException(String.Format("O chamado {0} não possui um andamento.", CodChamado.ToString))
            End If
            If Not oUsuario.Carrega(CodUsuario, Nothing) Then
                Throw New ApplicationException(String.Format("O usuário {0} não pode ser carregado.", CodUsuario.ToString))
            End If

            agora = BOMisc.DataHoraAtual(Nothing, Nothing)

            oDecisao.CodPaciente = oPaciente.CodPaciente
            oDecisao.CodEquipe = CodEquipe
            ' The decision's local is the call's origin, and later the call's destination is set
            ' to this same local.
            oDecisao.CodLocal = oChamado.CodOrigem
            oDecisao.Descricao = "Decisão automática gerada pelo True Tracker"
            oDecisao.TipoDecisao = eTipoDecisao.Primeira
            oDecisao.Decisao = eDecisoes.IntervencaoNecessariaEPossivel
            oDecisao.CodUsuario = CodUsuario
            oDecisao.Datahora = agora
            oDecisao.Medicalizado = False
            ' Fixed type-of-aid code for automatic decisions, together with medium severity and
            ' first-level activation.
            oDecisao.CodTs = 7
            oDecisao.Gravidade = eGravidades.Media
            oDecisao.CodigoAcionamento = eCodigoAcionamento.Codigo1
            ' Salva's required-field checks pass because local, user, date-time, decision and the
            ' medicalised flag are all set above.
            oDecisao.Salva(trans)

            Dim oFabricaEventos As New BOEvento.FabricaDeEventos
            ' The event factory receives the saved decision and the shared transaction. Its
            ' NovoEvento and Descricao are read afterwards to fill the progress record, so this
            ' call must come before the With block below.
            oFabricaEventos.CriaDeslocar(Nothing,
                                         Nothing,
                                         oDecisao,
                                         oUsuario.CodUsuario.Value,
                                         eOrigensEventos.SAPHCliente,
                                         Nothing,
                                         Nothing,
                                         False,
                                         BOEvento.eChamador.CriaRegulacaoAutomatica,
                                         trans,
                                         Nothing)

            oChamado.CodDestino = oDecisao.CodLocal
            oChamado.Situacao = eSituacaoChamado.Missao
            oChamado.Salva(trans)

            ' NrEquipes is set to 0 when empty, so the increment gives 1 for the first team
            ' instead of failing on .Value.
            With oAndamento
                If Not .NrEquipes.HasValue Then
                    .NrEquipes = 0
                End If
                .Medico = oUsuario.Pessoa.Nome
                .NrEquipes = .NrEquipes.Value + 1
                .Equipe = oEquipe.Nome
                .Evento = BOEventos.Valor2Texto(oFabricaEventos.NovoEvento)
                .HorarioEvento = agora
                .HorarioDecisao = agora
                .Situacao = oChamado.Situacao
                .Motivo = oChamado.Motivo
                .DescEvento = oFabricaEventos.Descricao
                .Salva(trans)
            End With

            DBControl.FinalizaTransacao(trans, True)

        Catch ex As Exception
            ' A failure during rollback is swallowed so that the exception reported is the one
            ' that caused the rollback.
            Try
                DBControl.FinalizaTransacao(trans, False)
            Catch
            End Try
            Throw New ApplicationException(String.Format("Problema ao criar a regulação automática: {0}", ex.ToString))
        End Try
    End Sub

    ''' <summary>
    ''' Comma-separated protocol codes and their descriptions, built by
    ''' CarregaProtocoloCondutasSelecionados and read by SalvaListaCondutas. Because they are
    ''' Shared, every caller in the process reads and overwrites the same pair.
    ''' </summary>
    Public Shared sCodCondutas As String = String.Empty
    Public Shared sDescCondutas As String = String.Empty

    ''' <summary>
    ''' Options for BuscaTipoDecisao. ConsiderarEquipe defaults to True, and OrderbyDesc and
    ''' PorTipoDecisao are applied only when they have values.
    ''' </summary>
    Public Class FiltroBuscaTipoDecisao
        Public oChamado As BOChamado
        Public oPaciente As BOPaciente
        Public TipoDecisao As eTipoDecisao
        Public Database As eDatabases = eDatabases.Producao
        Public OrderbyDesc As Nullable(Of Boolean)
        Public Trans As Object = Nothing
        Public ConsiderarEquipe As Boolean = True
        Public PorTipoDecisao As Nullable(Of Boolean)
    End Class

    ''' <summary>
    ''' Input for CopiaDadosDecisao. When Decisao is set, that instance is modified and CodDecisao
    ''' is ignored; otherwise the decision with CodDecisao is loaded. TipoDecisao is the type the
    ''' copy is meant for.
    ''' </summary>
    Public Class OpcoesCopiaDadosDecisao
        Public CodDecisao As Integer
        Public Decisao As BODecisao
        Public TipoDecisao As eTipoDecisao
    End Class

    ''' <summary>
    ''' Collaborators that RegistraDecisao passes to RegistroDecisaoDadosTrabalho; this class only
    ''' passes them along.
    ''' </summary>
    Public Class InjetorDependencias
        Public Property Solicitante() As EVTADOR.ISolicitanteEventos
        Public Property PCRNotificador() As EVTADOR.PCR.IPCRNotificador
        Public Property BoletimControlador() As EVTADOR.IBoletimControlador
        Public Property ProntuarioControlador() As EVTADOR.SuporteOperacoes.Decisao.IProntuarioControlador
        Public Property OperacoesTerceirizadas() As EVTADOR.IOperacoesTerceirizadas
    End Class

    ''' <summary>
    ''' Records a not-assigned first decision for a patient and returns it, or returns Nothing when
    ''' the user lacks the mobile-team regulation right, the patient does not load or is finalised,
    ''' or any of the patient's decisions already names a team. The save runs without a transaction.
    ''' </summary>
    Public Shared Function RegistraDecisaoNaoAtribuida(ByVal CodUsuario As Integer, ByVal CodPaciente As Integer, ByVal Horario As DateTime) As BODecisao
        If Not BOUsuario.PossuiDireito(CodUsuario, eDireitos.RegularChamadoEqMovel, Nothing) Then
            Return Nothing
        End If
        Dim _paciente As BOPaciente = New BOPaciente
        If Not _paciente.Carrega(CodPaciente, Nothing) OrElse _paciente.Situacao = eSituacaoPaciente.Finalizado Then Return Nothing
        Dim proximaDecisao As BODecisao
        Dim ultimaDecisao As BODecisao

        Dim decisoes = BODecisao.CarregaArray(New FiltroDecisao With {.CodPaciente = CodPaciente})

        If decisoes.Where(Function(x) x.CodEquipe.HasValue).Any() Then Return Nothing
        ' The newest decision by Datahora is the template, and Datahora.Value is read for every
        ' loaded decision during the sort.
        ultimaDecisao = (From x In decisoes Select x Order By x.Datahora.Value Descending).FirstOrDefault
        If ultimaDecisao IsNot Nothing Then
            ' CopiaDadosDecisao modifies ultimaDecisao itself and clears its key, so the object
            ' saved below is that same instance, with a cleared key and first-decision type.
            proximaDecisao = CopiaDadosDecisao(New OpcoesCopiaDadosDecisao With {.Decisao = ultimaDecisao,
                                                                                 .TipoDecisao = eTipoDecisao.Primeira})
        Else
            ' With no earlier decision, the only value carried over is the severity of the
            ' patient's call.
            proximaDecisao = New BODecisao With {.Gravidade = _paciente.Chamado.Gravidade}
        End If

        With proximaDecisao
            .AtivarSaphPCR = False
            .CodLocal = _paciente.Chamado.CodOrigem
            .CodPaciente = _paciente.CodPaciente
            .Decisao = eDecisoes.NaoAtribuida
            .TipoDecisao = eTipoDecisao.Primeira
            .Descricao = String.Empty
            .CodUsuario = CodUsuario
            .DatahoraInicio = Horario
            .Datahora = BOMisc.DataHoraAtual(Nothing, Nothing)
            ' Seconds between the given start and the current time. Example: Horario 10:00:00 and
            ' now 10:01:30 give 90. A start later than now gives a negative value.
            .TempoDecisao = CType(.Datahora.Value.Subtract(.DatahoraInicio.Value).TotalSeconds, Single)
            .Medicalizado = False
            .Salva()
        End With

        Return proximaDecisao

    End Function

    ''' <summary>
    ''' Records a decision in three guarded phases and reports the outcome in a response instead of
    ''' throwing. oResposta.Sucesso stays Nothing while work can continue, and each phase runs only
    ''' if no earlier one set it. The phases are: open the transaction, build the working data and
    ''' validate it, then register. Every failure is logged to the event log, rolled back and turned
    ''' into a message scoped to this method.
    ''' </summary>
    Public Shared Function RegistraDecisao(dependencias As BODecisao.InjetorDependencias,
                                           dados As SuporteOperacoes.Decisao.RegistroDecisaoDados) As SuporteOperacoes.Decisao.RegistraDecisaoResposta


        Dim oResposta As New SuporteOperacoes.Decisao.RegistraDecisaoResposta
        Dim trans As Object = Nothing
        Dim dadosTrabalho As SuporteOperacoes.Decisao.RegistroDecisaoDadosTrabalho = Nothing

        Try
            ' If the transaction cannot be opened, Sucesso becomes False and both later phases are
            ' skipped.
            trans = DBControl.CriaTransacao(eDatabases.Producao)
        Catch ex As Exception
            BOUtil.EventMsg(ex,
                             EventLogEntryType.Error, BOUtil.eEventID.RegistroDecisao)

            DBControl.FinalizaTransacao(trans, False)
            oResposta.Sucesso = False
            oResposta.CodDecisao = Nothing
            oResposta.Mensagens.Add(New SuporteOperacoes.RegraMensagemValidacao With {.Escopo = "BODecisao.RegistraDecisao", .Mensagem = ex.Message})
        End Try

        If Not oResposta.Sucesso.HasValue Then

            Try
                dadosTrabalho = New SuporteOperacoes.Decisao.RegistroDecisaoDadosTrabalho(dados,
                                                                                          dependencias,
                                                                                          trans)

                Dim oValidador =
                    New SuporteOperacoes.Decisao.DecisaoValidadorRegistro(dadosTrabalho)

                ' Any validation message at all, critical or not, rolls back and stops
                ' registration.
                oResposta.AdicionaMensagens(oValidador.ValidaRegras())
                ' If Mensagens is Nothing, the ?. comparison yields Nothing, which the If treats
                ' as False.
                If oResposta.Mensagens?.Count > 0 Then
                    DBControl.FinalizaTransacao(trans, False)
                    oResposta.Sucesso = False

                End If


            Catch ex As Exception
                BOUtil.EventMsg(ex,
                                   EventLogEntryType.Error, BOUtil.eEventID.RegistroDecisao)

                oResposta.AdicionaMensagem(New SuporteOperacoes.RegraMensagemValidacao With {.Escopo = "BODecisao.RegistraDecisao", .Mensagem = ex.Message})


                DBControl.FinalizaTransacao(trans, False)
                oResposta.Sucesso = False
                oResposta.CodDecisao = Nothing
            End Try
        End If


        If Not oResposta.Sucesso.HasValue Then
            Try
                Dim oRegistrador =
                    New SuporteOperacoes.Decisao.DecisaoRegistrador(dadosTrabalho)

                oResposta.AdicionaMensagens(oRegistrador.RegistraDecisao())

                ' Registration commits when it produced no critical message, even if it added
                ' other messages.
                If oResposta.SemMensagemCritica() Then
                    DBControl.FinalizaTransacao(trans, True)
                    oResposta.Sucesso = True
                    ' The key is read from dados.Decisao after registration, so it depends on the
                    ' registrar having saved that object.
                    oResposta.CodDecisao = dados.Decisao.CodDecisao
                    ' ComplementaDecisao runs after the commit, so its messages are added to a
                    ' response already marked successful.
                    oResposta.AdicionaMensagens(oRegistrador.ComplementaDecisao())
                Else
                    DBControl.FinalizaTransacao(trans, False)
                    oResposta.Sucesso = False
                    oResposta.CodDecisao = Nothing
                End If


            Catch ex As Exception
                BOUtil.EventMsg(ex,
                                EventLogEntryType.Error, BOUtil.eEventID.RegistroDecisao)


                oResposta.Mensagens.Add(New SuporteOperacoes.RegraMensagemValidacao With {.Escopo = "BODecisao.RegistraDecisao", .Mensagem = ex.Message})

                DBControl.FinalizaTransacao(trans, False)
                oResposta.Sucesso = False
                oResposta.CodDecisao = Nothing

            End Try

        End If

        Return oResposta
    End Function

    ''' <summary>
    ''' Orders decisions by Datahora, and obj must be a BODecisao or DirectCast throws. A decision
    ''' without a date counts as smaller than one with a date, and two undated decisions are equal.
    ''' Example: sorting 10:00, no date, 09:00 gives no date, 09:00, 10:00.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Dim d As BODecisao = DirectCast(obj, BODecisao)

        If Datahora.HasValue AndAlso Not d.Datahora Is Nothing Then
            Return Datahora.Value.CompareTo(d.Datahora.Value)
        Else
            If Datahora.HasValue Then
                Return 1
            ElseIf d.Datahora.HasValue Then
                Return -1
            Else
                Return 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Records the destination hospital's acknowledgement of this decision. It checks that no
    ''' acknowledgement exists yet and that the hospital is the destination. It then prepends an
    ''' acknowledgement note to the call's progress event text, stamps CienteViewer with the current
    ''' time, saves the decision, updates any referral, and commits everything together. On failure
    ''' it rolls back and rethrows the original exception.
    ''' </summary>
    Public Sub Ciente(ByVal Hospital As BOHospital)

        Dim trans As Object = Nothing
        Try
            Dim agora As DateTime = BOMisc.DataHoraAtual(Nothing, Nothing)
            Dim objAndamento As New BOAndamento
            Dim objUsuario As New BOUsuario

            ' The transaction is opened before the checks, so every rejection below also goes
            ' through the rollback in the Catch block.
            trans = DBControl.CriaTransacao(eDatabases.Producao)

            If CienteViewer.HasValue Then
                Throw New ApplicationException(String.Format("Esta decisão possui ciência dada em {0} {1}!",
                                                             CienteViewer.Value.ToShortDateString,
                                                             CienteViewer.Value.ToShortTimeString))

            End If

            ' An explicit destination hospital takes precedence. Only when it is empty is the
            ' hospital of the decision's local used, and a local with no hospital is rejected.
            If CodHospitalDestino.HasValue Then
                If CodHospitalDestino.Value <> Hospital.CodHospital.Value Then
                    Throw New ApplicationException("Ciência só pode ser dada pelo hospital destino do paciente.")
                End If
            Else
                Dim localDestino As New BOLocal
                ' CodLocal.Value is read directly, and the local is loaded outside the
                ' transaction.
                If Not localDestino.Carrega(CodLocal.Value, Nothing, Nothing) Then
                    Throw New ApplicationException("Local destino da decisão não encontrado!")
                End If
                If Not (localDestino.CodHospital.HasValue) OrElse
                    (localDestino.CodHospital.Value <> Hospital.CodHospital.Value) Then

                    Throw New ApplicationException("Ciência só pode ser dada pelo hospital destino do paciente.")

                End If
            End If

            If Not objAndamento.CarregaAK1(Paciente.CodChamado.Value, trans) Then
                Throw New ApplicationException(String.Format("O chamado {0} não possui um andamento.", Paciente.CodChamado.Value.ToString))
            End If
            Dim textoEvento As String = String.Format("DESTINO CIENTE {0} - {1}",
                                                      Hospital.Nome,
                                                      objAndamento.DescEvento)
            ' Keeps the text within 500 characters: a longer text is cut to 494 characters and
            ' "(...)" is appended, which gives 499.
            If textoEvento.Length > 500 Then
                textoEvento = String.Format("{0}(...)", textoEvento.Substring(0, 494))
            End If
            objAndamento.DescEvento = textoEvento
            objAndamento.Salva(trans)

            ' The stamp is set before Salva so the saved row carries it. Salva's required-field
            ' checks apply here too.
            CienteViewer = agora
            Salva(trans)

            Torvilia.ControleEncaminhamento.AtualizaEncaminhamentoSeHouver(Me.CodPaciente.Value, trans)

            DBControl.FinalizaTransacao(trans, True)


        Catch ex As Exception
            Try
                DBControl.FinalizaTransacao(trans, False)
            Catch
            End Try
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Builds the TS/CID10 label from the related object's ToString. TS takes precedence when both
    ''' codes are set, and with neither the result is String.Empty. The lazy getter may load from
    ''' the database.
    ''' </summary>
    Public Function GeraTextoTsCid10() As String

        Dim sRet As String

        If Me.CodTs.HasValue Then
            sRet = Me.TipoSocorro.ToString
        ElseIf Me.CodCid10.HasValue Then
            sRet = Me.Cid10.ToString
        Else
            sRet = String.Empty
        End If

        Return sRet

    End Function

    ''' <summary>
    ''' Turns the search options into a FiltroDecisao and runs CarregaDT with the given transaction
    ''' and database. Second decisions, or type Nenhuma when teams are considered, are limited to
    ''' decisions that have a team. The local filter applies only to Socorro and SocorroMultiplo
    ''' calls.
    ''' </summary>
    Public Shared Function BuscaTipoDecisao(ByVal oFiltroBuscaTipoDecisao As FiltroBuscaTipoDecisao) As DataTable

        Dim oFiltro As New FiltroDecisao

        If oFiltroBuscaTipoDecisao.TipoDecisao = eTipoDecisao.Segunda Or
           (oFiltroBuscaTipoDecisao.TipoDecisao = eTipoDecisao.Nenhuma AndAlso oFiltroBuscaTipoDecisao.ConsiderarEquipe) Then
            oFiltro.EquipeNotNull = True
        End If

        If Not oFiltroBuscaTipoDecisao.oPaciente Is Nothing AndAlso oFiltroBuscaTipoDecisao.oPaciente.CodPaciente.HasValue Then
            oFiltro.CodPaciente = oFiltroBuscaTipoDecisao.oPaciente.CodPaciente.Value
        End If

        If Not oFiltroBuscaTipoDecisao.OrderbyDesc Is Nothing AndAlso oFiltroBuscaTipoDecisao.OrderbyDesc.HasValue Then
            oFiltro.OrderByDesc = oFiltroBuscaTipoDecisao.OrderbyDesc.Value
        End If

        ' The type filter is applied only when PorTipoDecisao is explicitly True. Otherwise
        ' TipoDecisao affects only the team and local rules.
        If Not oFiltroBuscaTipoDecisao.PorTipoDecisao Is Nothing AndAlso oFiltroBuscaTipoDecisao.PorTipoDecisao.HasValue AndAlso oFiltroBuscaTipoDecisao.PorTipoDecisao.Value = True Then
            oFiltro.PorTipoDecisao = oFiltroBuscaTipoDecisao.PorTipoDecisao.Value
            oFiltro.TipoDecisao = oFiltroBuscaTipoDecisao.TipoDecisao
        End If

        ' If Motivo is Nothing the Or yields Nothing, and the If below treats that as False, so no
        ' local filter is added.
        Dim bFiltrarPorLocal As Nullable(Of Boolean) = If(oFiltroBuscaTipoDecisao.oChamado Is Nothing,
            False,
            oFiltroBuscaTipoDecisao.oChamado.Motivo = eMotivo.Socorro Or oFiltroBuscaTipoDecisao.oChamado.Motivo = eMotivo.SocorroMultiplo)
        If bFiltrarPorLocal Then
            ' Example: for a Socorro call with destination 40 and origin 12, a second-decision
            ' search filters on local 40 and a first-decision search on 12. With no destination,
            ' both use 12.
            If oFiltroBuscaTipoDecisao.TipoDecisao = eTipoDecisao.Segunda Then
                If oFiltroBuscaTipoDecisao.oChamado.CodDestino IsNot Nothing Then
                    oFiltro.CodLocal = oFiltroBuscaTipoDecisao.oChamado.CodDestino.Value
                Else
                    oFiltro.CodLocal = oFiltroBuscaTipoDecisao.oChamado.CodOrigem.Value
                End If
            ElseIf oFiltroBuscaTipoDecisao.TipoDecisao = eTipoDecisao.Primeira Then
                oFiltro.CodLocal = oFiltroBuscaTipoDecisao.oChamado.CodOrigem.Value
            End If
        End If

        Return BODecisao.CarregaDT(oFiltro, Trans:=oFiltroBuscaTipoDecisao.Trans, UseDB:=oFiltroBuscaTipoDecisao.Database)

    End Function

    ''' <summary>
    ''' Prepares a decision to serve as the template for a new one. It clears the key, user,
    ''' incident, link, keep-regulation reason, times, dates, description and fast dispatch, and
    ''' sets the decision to not assigned. Patient, local, team, hospital, transport and CID10
    ''' values stay. When Decisao is given, that instance is changed and returned; when only a key
    ''' is given, it is loaded first and the load result is not checked.
    ''' </summary>
    Public Shared Function CopiaDadosDecisao(ByVal opcoes As OpcoesCopiaDadosDecisao) As BODecisao

        Dim oDecisao As BODecisao
        If opcoes.Decisao Is Nothing Then
            oDecisao = New BODecisao
            oDecisao.Carrega(opcoes.CodDecisao)
        Else
            oDecisao = opcoes.Decisao
        End If

        With oDecisao
            .CodDecisao = Nothing
            .Decisao = eDecisoes.NaoAtribuida
            .CodUsuario = Nothing
            .CodIncidente = Nothing
            .CodIncidenteLocal = Nothing
            .CodMotivoManterRegulacao = Nothing
            .CodLigacao = Nothing
            .Datahora = Nothing
            .DatahoraInicio = Nothing
            .Descricao = String.Empty
            .DespachoRapido = Nothing
            .TempoDecisao = Nothing
            .TempoDeslocamento = Nothing
            .TempoPartida = Nothing
            .TempoResposta = Nothing
            .TempoAtendimentoLocal = Nothing
            .TempoAcionamento = Nothing
        End With
        ' A Nothing type on either side makes this comparison Nothing, which counts as False, so
        ' the clinical fields are kept.
        If oDecisao.TipoDecisao <> opcoes.TipoDecisao Then

            Dim flag_Desc_Doc = False

            ' Example: going from a first to a second decision keeps severity, TS and the four
            ' questionnaire codes only if the IACBloqueio parameter loads with a True bit. Any
            ' other change of type clears them.
            If oDecisao.TipoDecisao = eTipoDecisao.Primeira AndAlso opcoes.TipoDecisao = eTipoDecisao.Segunda Then

                Dim oParametroCtrlIAMedico As New BOParametro
                If oParametroCtrlIAMedico.CarregaAK1(eParametros.IACBloqueio, Nothing, Nothing) AndAlso oParametroCtrlIAMedico.ValorBit IsNot Nothing Then
                    flag_Desc_Doc = oParametroCtrlIAMedico.ValorBit.Value
                Else
                    flag_Desc_Doc = False
                End If

            End If

            If flag_Desc_Doc = False Then
                With oDecisao
                    .Gravidade = Nothing
                    .CodTs = Nothing
                    .CodVias = Nothing
                    .CodConsciencia = Nothing
                    .CodPulso = Nothing
                    .CodExposicao = Nothing
                End With
            End If

        End If

        Return oDecisao


    End Function

    ''' <summary>
    ''' Search options for CarregaProtocoloCondutas. CodDecisao takes precedence; Condutas, a
    ''' comma-separated code list, is used only when no key is given.
    ''' </summary>
    Public Class FiltroBuscaProtocoloCondutas
        Public CodDecisao As Nullable(Of Integer)
        Public Database As eDatabases = eDatabases.Producao
        Public Condutas As String
    End Class

    ''' <summary>
    ''' Input for CarregaProtocoloCondutasSelecionados. _Decisao and _TipoDecisao describe a move
    ''' from one decision type to another, and _CodDecisao, when set, is the decision whose stored
    ''' protocols are read.
    ''' </summary>
    Public Class FiltroCarregaProtocoloCondutasSelecionados
        Public _DefaultDB As eDatabases
        Public _CodDecisao As Nullable(Of Integer) = Nothing
        Public _Decisao As BODecisao = Nothing
        Public _TipoDecisao As Nullable(Of eTipoDecisao) = Nothing
    End Class

    ''' <summary>
    ''' Fills a list box either from a decision's stored protocol links or from a comma-separated
    ''' code list. It then turns the items into a dictionary of integer code to text, keeping the
    ''' first text for a repeated code. Example: items (5,A), (5,B), (7,C) give {5: A, 7: C}. It
    ''' returns Nothing, not an empty dictionary, when the filter is Nothing or nothing is found.
    ''' </summary>
    Public Shared Function CarregaProtocoloCondutas(ByVal oFiltro As FiltroBuscaProtocoloCondutas) As Dictionary(Of Integer, String)
        Dim _tlbPC As New SyleNia.TListBox
        Dim _dictResultado As Dictionary(Of Integer, String) = Nothing

        If Not oFiltro Is Nothing Then
            If oFiltro.CodDecisao.HasValue Then
                BODecisaoConduta.CarregaListaFKCodDecisao(_tlbPC, oFiltro.CodDecisao.Value,
                                                          True,
                                                          Nothing,
                                                          0,
                                                          Nothing,
                                                          oFiltro.Database)
            ElseIf String.IsNullOrEmpty(oFiltro.Condutas) = False Then
                BOConduta.CarregaListaAK1(_tlbPC, New FiltroConduta With {.sListaCodConduta = oFiltro.Condutas},
                                          0,
                                          Nothing,
                                          oFiltro.Database)
            End If
            If _tlbPC.Items.Count > 0 Then
                _dictResultado = New Dictionary(Of Integer, String)
                For Each _it As SyleNia.ListItem In _tlbPC.Items
                    If Not _dictResultado.ContainsKey(CInt(_it.Value)) Then
                        _dictResultado.Add(CInt(_it.Value), _it.Text)
                    End If
                Next
            End If
        End If
        Return _dictResultado
    End Function

    ''' <summary>
    ''' Rebuilds the shared sCodCondutas and sDescCondutas. When a first decision becomes a second
    ''' and the Protocolo_Decisoes_Segunda_Decisao parameter bit is True, both are emptied so
    ''' nothing is carried over. Otherwise the protocols come from the given decision's stored
    ''' links, or, with no key, from the codes already held in sCodCondutas.
    ''' </summary>
    Public Shared Sub CarregaProtocoloCondutasSelecionados(ByVal oFiltro As FiltroCarregaProtocoloCondutasSelecionados)

        If Not oFiltro Is Nothing Then
            Dim oBOP As BOParametro

            If Not oFiltro._Decisao Is Nothing AndAlso oFiltro._Decisao.TipoDecisao.HasValue AndAlso oFiltro._Decisao.TipoDecisao.Value = eTipoDecisao.Primeira AndAlso oFiltro._TipoDecisao.HasValue AndAlso oFiltro._TipoDecisao.Value = eTipoDecisao.Segunda Then
                oBOP = New BOParametro
                If oBOP.CarregaAK1(eParametros.Protocolo_Decisoes_Segunda_Decisao, Nothing, Nothing) Then
                    If Not oBOP.ValorBit Is Nothing AndAlso oBOP.ValorBit.Value = True Then
                        sCodCondutas = String.Empty
                        sDescCondutas = String.Empty
                        Return
                    End If
                End If
            End If

            Dim dictResultado As Dictionary(Of Integer, String)

            If Not oFiltro._CodDecisao Is Nothing AndAlso Not oFiltro._CodDecisao Is Nothing AndAlso oFiltro._CodDecisao.HasValue = True Then
                dictResultado = CarregaProtocoloCondutas(New FiltroBuscaProtocoloCondutas With {.CodDecisao = oFiltro._CodDecisao.Value,
                                                                                                .Database = oFiltro._DefaultDB})
            Else
                ' sCodCondutas is read here, before the reset just below, so the current selection
                ' is re-resolved against the database rather than lost.
                dictResultado = CarregaProtocoloCondutas(New FiltroBuscaProtocoloCondutas With {.Condutas = sCodCondutas,
                                                                                                .Database = oFiltro._DefaultDB})
            End If
            ' Both strings are cleared even when the lookup finds nothing, so a failed lookup
            ' leaves an empty selection and not the previous one.
            sCodCondutas = String.Empty
            sDescCondutas = String.Empty

            If Not dictResultado Is Nothing AndAlso dictResultado.Count > 0 Then
                Dim sbDescCondutas As New StringBuilder
                Dim sbCodCondutas As New StringBuilder
                For Each k As KeyValuePair(Of Integer, String) In dictResultado
                    ' Commas go only between items, in the dictionary's enumeration order.
                    ' Example: {5: A, 7: C} gives codes "5,7" and descriptions "A,C".
                    If String.IsNullOrEmpty(sbCodCondutas.ToString) Then
                        sbDescCondutas.AppendFormat("{0}", k.Value)
                        sbCodCondutas.AppendFormat("{0}", k.Key.ToString)
                    Else
                        sbDescCondutas.AppendFormat(",{0}", k.Value)
                        sbCodCondutas.AppendFormat(",{0}", k.Key.ToString)
                    End If
                Next
                sDescCondutas = sbDescCondutas.ToString
                sCodCondutas = sbCodCondutas.ToString
            End If

        End If

    End Sub

    ''' <summary>
    ''' Saves the shared code list as the protocols of the given decision. Each code becomes a list
    ''' item with the code as both text and value. Nothing happens when the list is empty, and the
    ''' shared strings are not cleared afterwards.
    ''' </summary>
    Public Shared Sub SalvaListaCondutas(ByVal Cod_Decisao As Integer, Optional ByVal Trans As Object = Nothing)
        If Not (String.IsNullOrEmpty(BODecisao.sCodCondutas)) Then
            Dim _tl As New SyleNia.TListBox
            Dim sDescResultado As New StringBuilder
            Dim sCodCondutas() As String = BODecisao.sCodCondutas.Split(CChar(","))
            For Each sCod As String In sCodCondutas
                _tl.Items.Add(New SyleNia.ListItem(sCod, sCod))
            Next
            BODecisaoConduta.SalvaListaCodDecisao(_tl, Cod_Decisao, Trans)
        End If
    End Sub

    ''' <summary>
    ''' Copies CarregaArray's result into a list, using that method's default Producao database.
    ''' </summary>
    Public Shared Function BuscaDecisoesPaciente(ByVal Filtro As FiltroDecisao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As List(Of BODecisao)

        Dim listaRetorno As New List(Of BODecisao)
        listaRetorno.AddRange(CarregaArray(Filtro, nMaxReg, Trans))
        Return listaRetorno

    End Function

    ''' <summary>
    ''' Marks the decision's patient as finalised and updates any referral. If no team linked to the
    ''' call is still pending and no other patients remain, it also closes the call. That means:
    ''' create a referral if none exists, raise the close-call event through the decision's team,
    ''' mark the call as closed with end time and total time, remove its progress record, and save.
    ''' Everything runs in the caller's transaction.
    ''' </summary>
    Public Shared Sub FinalizaPaciente(ByVal decisao As BODecisao, ByVal iCodUsuario As Integer, ByVal iCodChamado As Integer, ByVal oTrans As Object)

        Dim oPaciente As BOPaciente = New BOPaciente
        Dim oChamado As BOChamado = New BOChamado
        Dim oEquipe As BOEquipe

        If decisao.CodPaciente.HasValue Then

            If oPaciente.Carrega(decisao.CodPaciente.Value, oTrans) Then
                oPaciente.Situacao = eSituacaoPaciente.Finalizado
                oPaciente.Salva(oTrans)
                Torvilia.ControleEncaminhamento.AtualizaEncaminhamentoSeHouver(oPaciente.CodPaciente.Value, oTrans)
            End If

        End If

        Dim apoPendente As KeyValuePair(Of Boolean, String) = BOChamado.VerificaEquipesVinculadaAoChamado(iCodChamado, oTrans)

        If Not apoPendente.Key Then 'caso não tenha outras decisões aguardando apoio

            ' From here on decisao.CodPaciente and decisao.CodEquipe are read with .Value, so both
            ' must be set whenever the call may be closed.
            If Not BOPaciente.ExistemMaisPacientes(iCodChamado, decisao.CodPaciente.Value, oTrans) Then

                Dim oEnc As New BOEncaminhamento
                If Not oEnc.CarregaAK1(iCodChamado, decisao.CodPaciente, oTrans) Then
                    ' The call is loaded here only to build the referral. It is loaded again
                    ' below, after the event is created, so the save starts from its current
                    ' state.
                    oChamado.Carrega(iCodChamado, oTrans, Nothing)
                    BOEncaminhamento.GeraESalvaEncaminhamento(oChamado, oPaciente, decisao, oTrans)
                End If

                'FECHA O CHAMADO
                oEquipe = New BOEquipe
                oEquipe.Carrega(decisao.CodEquipe.Value, oTrans)
                Dim oFabricaEventos As New BOEvento.FabricaDeEventos
                oFabricaEventos.Cria(Nothing,
                                     oEquipe,
                                     iCodUsuario,
                                     eOrigensEventos.PainelControle,
                                     eEventos.FecharChamado,
                                     String.Empty,
                                     String.Empty,
                                     String.Empty,
                                     Nothing,
                                     False,
                                     0,
                                     0,
                                     Nothing,
                                     oTrans,
                                     Nothing)


                If oChamado.Carrega(iCodChamado, oTrans, Nothing) Then

                    oChamado.Situacao = eSituacaoChamado.Encerrado
                    oChamado.HoraFim = BOMisc.DataHoraAtual(Nothing, Nothing)
                    If oChamado.TempoRecepcao.HasValue Then
                        ' TempoRecepcao is divided by 60 and added to the minutes between start
                        ' and end. Example: 120 plus a 10:00 to 10:30 call gives 2 + 30 = 32.
                        oChamado.TempoTotal = (oChamado.TempoRecepcao.Value / 60) + CSng(oChamado.HoraFim.Value.Subtract(oChamado.HoraInicio.Value).TotalMinutes)
                    Else
                        oChamado.TempoTotal = CSng(oChamado.HoraFim.Value.Subtract(oChamado.HoraInicio.Value).TotalMinutes)
                    End If

                    Dim oAndamento As New BOAndamento
                    ' The call's progress record is deleted when the call closes, before the call
                    ' itself is saved.
                    If oAndamento.CarregaAK1(iCodChamado, oTrans) Then
                        oAndamento.Remove(oTrans)
                    End If

                    oChamado.Salva(oTrans)
                End If

            End If


        End If


    End Sub


    ''' <summary>
    ''' When a patient is added to a call, repeats the call's earliest first-type
    ''' intervention-needed-and-possible decision for the new patient, if one exists. It sets the
    ''' patient to in-care, saves a copy of the decision for them with the current user and time,
    ''' copies the original decision's protocols and team information to it, and does all of this in
    ''' the caller's transaction.
    ''' </summary>
    Public Shared Sub AvaliaDecisaoNovoPaciente(ByVal codUsuario As Integer, ByVal chamado As BOChamado, ByVal paciente As BOPaciente, ByVal trans As Object)

        Dim decisoes = BODecisao.CarregaArray(New FiltroDecisao With {.CodChamado = chamado.CodChamado,
                                                         .TipoDecisao = eTipoDecisao.Primeira,
                                                         .Decisao = eDecisoes.IntervencaoNecessariaEPossivel},
                                                  trans:=trans)
        ' decisaoOrigem is typed Object, so its member accesses below are late-bound and resolved
        ' at run time. A renamed property would fail only when this code runs.
        Dim decisaoOrigem As Object = (From x In decisoes Select x Order By x.Datahora).FirstOrDefault

        If Not decisaoOrigem Is Nothing Then
            ' Only the listed fields are copied. Dates, times, incident, link, destination
            ' hospital and the clinical questionnaire codes start empty on the new decision.
            Dim decisao2 As New BODecisao With {.CodCid10 = decisaoOrigem.codCid10,
                                                          .CodDecisao = decisaoOrigem.CodDecisao,
                                                          .CodEquipe = decisaoOrigem.CodEquipe,
                                                          .CodigoAcionamento = decisaoOrigem.CodigoAcionamento,
                                                          .CodLocal = decisaoOrigem.CodLocal,
                                                          .CodMotivoTransporte = decisaoOrigem.CodMotivoTransporte,
                                                          .CodTptran = decisaoOrigem.CodTpTRan,
                                                          .CodTs = decisaoOrigem.CodTs,
                                                         .Decisao = decisaoOrigem.decisao,
                                                         .Descricao = String.Empty,
                                                         .DespachoRapido = decisaoOrigem.DespachoRapido,
                                                         .EmVagaZero = decisaoOrigem.EmVagaZero,
                                                         .Gravidade = decisaoOrigem.Gravidade,
                                                         .Medicalizado = decisaoOrigem.Medicalizado,
                                                         .TextoTsCid10 = decisaoOrigem.TextoTSCid10,
                                                         .TipoDecisao = decisaoOrigem.TipoDecisao
                                                         }
            paciente.Situacao = eSituacaoPaciente.Atendimento
            paciente.Salva(trans)
            paciente.Carrega(paciente.CodPaciente, trans)

            ' The origin decision's key is passed, so the protocol list is rebuilt from that
            ' decision's stored protocols.
            BODecisao.CarregaProtocoloCondutasSelecionados(New FiltroCarregaProtocoloCondutasSelecionados With {._Decisao = decisaoOrigem,
                                                                                                                  ._CodDecisao = decisaoOrigem.CodDecisao})

            ' The copied key is cleared so Salva stores a new decision. The code below reads the
            ' key Salva leaves on decisao2.
            decisao2.CodDecisao = Nothing
            decisao2.CodPaciente = paciente.CodPaciente
            decisao2.CodUsuario = codUsuario
            decisao2.Datahora = BOMisc.DataHoraAtual(Nothing, Nothing)
            decisao2.Salva(trans)
            ' Reloading by the new key refreshes every field from the database and clears cached
            ' references before the protocols and team data are copied.
            decisao2.Carrega(decisao2.CodDecisao, trans)
            ' Relies on the CarregaProtocoloCondutasSelecionados call above having just filled the
            ' shared code list from the origin decision.
            BODecisao.SalvaListaCondutas(decisao2.CodDecisao, trans)

            BOInfoEquipe.CopiaDadosDecisao(chamado.CodChamado, decisaoOrigem.CodPaciente, decisao2.CodDecisao, decisao2.CodEquipe, decisao2.CodUsuario, trans)

        End If

    End Sub


    ''' <summary>
    ''' Checks that both the decisions table and the referrals table have the column behind
    ''' EmVagaZero. For each missing column it adds a message, writes them together as one
    ''' information event-log entry, and returns False. When both exist it returns True.
    ''' </summary>
    Public Shared Function CheckVagaZero() As Boolean
        Dim _sb As New StringBuilder
        Try

            If Not VerificaExistenciaAtributoEmVagaZero() Then
                _sb.Append(ML.Valor("WColunaVagazeroDecisoes"))
            End If
            If Not BOEncaminhamento.VerificaExistenciaAtributoEmVagaZero() Then
                ' The line break is added only when both are missing, so a single message has no
                ' trailing newline.
                If _sb.Length > 0 Then _sb.AppendLine()
                _sb.Append(ML.Valor("WColunaVagazeroEncaminhamentos"))
            End If

            If _sb.Length > 0 Then
                BOUtil.EventMsg(_sb.ToString,
                                EventLogEntryType.Information,
                                BOUtil.eEventID.Indefinido)
                Return False
            End If

            Return True

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Always asks the Producao database, with no transaction, and converts DBDecisao's result with
    ''' CBool.
    ''' </summary>
    Public Shared Function VerificaExistenciaAtributoEmVagaZero() As Boolean
        Return CBool(DBDecisao.ExisteAtributoEmVagaZero(Nothing, eDatabases.Producao))
    End Function

    ''' <summary>
    ''' Runs the automatic-regulation rules for a call and returns whether they were met. It may
    ''' also fill this decision's severity, diagnosis and transport fields. The DiagPrimeiraDecisao
    ''' and DiagTransportes parameters must load with bit values, because .Value is read without a
    ''' check. Those bits choose whether a TS code or a CID10 code is filled.
    ''' </summary>
    Public Function VerificaRegOuFluxoAutomatica(motivo As Integer,
                                                 codFatoCausador As Integer,
                                                 servicoFluxo As Integer) As Boolean

        Dim diagnosticoPrimeira As Boolean
        Dim diagnosticoTransporte As Boolean

        Dim parametroCid10 As New BOParametro
        Dim parametroTS As New BOParametro
        Dim parametroRegGeral As New BOParametro
        Dim fatoCausador As New BOFatoCausador

        parametroCid10.CarregaAK1(eParametros.DiagPrimeiraDecisao, Nothing, Nothing)
        diagnosticoPrimeira = parametroCid10.ValorBit.Value

        parametroTS.CarregaAK1(eParametros.DiagTransportes, Nothing, Nothing)
        diagnosticoTransporte = parametroTS.ValorBit.Value

        fatoCausador.Carrega(codFatoCausador, Nothing)

        parametroRegGeral.CarregaAK1(eParametros.RecepcaoComRegulacaoInformacoes, Nothing, Nothing)

        Dim codCid10Regra As Nullable(Of Integer)
        Dim codTipoSocorro As Nullable(Of Integer)
        Dim codTipoTransporte As Nullable(Of Integer)
        Dim codMotivoTransporteRegra As Nullable(Of Integer)

        ' The parameter string lists values by position, with semicolons treated as commas.
        ' Position 0 is TS, 1 is CID10, 2 is transport type and 3 is transport reason; "0" or
        ' blank leaves a position unset, and extra positions are ignored. Example: "3;0, ,9" gives
        ' TS 3 and transport reason 9. Only TS and CID10 are passed to the rules.
        If Not String.IsNullOrEmpty(parametroRegGeral.ValorString) Then
            Dim regrasAtendimento() As String = parametroRegGeral.ValorString.Replace(";", ",").Split(CChar(","))
            If regrasAtendimento.Length > 0 Then
                For i As Integer = 0 To regrasAtendimento.Length - 1
                    If Not String.IsNullOrWhiteSpace(regrasAtendimento(i)) Then
                        ' val is Object, so the "0" comparison is late-bound, and CInt throws on a
                        ' position that is not numeric.
                        Dim val As Object = regrasAtendimento(i).Trim

                        Select Case i
                            Case 0
                                If val <> "0" Then codTipoSocorro = CInt(val)
                            Case 1
                                If val <> "0" Then codCid10Regra = CInt(val)
                            Case 2
                                If val <> "0" Then codTipoTransporte = CInt(val)
                            Case 3
                                If val <> "0" Then codMotivoTransporteRegra = CInt(val)
                        End Select
                    End If
                Next
            End If
        End If

        Dim oRegrasRegAut As New RegrasRegulacaoAutomatica
        oRegrasRegAut.RegrasRegAutomatica(fatoCausador,
                                         Nothing,
                                         codTipoSocorro,
                                         codCid10Regra,
                                         Nothing,
                                         motivo,
                                         diagnosticoPrimeira,
                                         diagnosticoTransporte)
        ' The result is stored in the function name before any fields are set, so it reflects only
        ' whether the rules were met.
        VerificaRegOuFluxoAutomatica = oRegrasRegAut.CumpriuRegras
        ' Fields are filled for automatic regulation only when the rules were met. For automatic
        ' flow they are filled whether or not the rules were met, and without the keep-regulation
        ' reason. Example: rules not met with RegulacaoAutomatica changes nothing, while rules not
        ' met with FluxoAutomatico still sets severity.
        If oRegrasRegAut.CumpriuRegras AndAlso servicoFluxo = eServicoFluxo.RegulacaoAutomatica Then

            CodMotivoManterRegulacao = oRegrasRegAut.CodMotivoManterReg
            Gravidade = oRegrasRegAut.Gravidade

            ' For Socorro and SocorroMultiplo calls, the DiagPrimeiraDecisao bit picks TS (True)
            ' or CID10 (False). Other reasons, apart from transport, get only severity.
            If motivo = eMotivo.Socorro OrElse motivo = eMotivo.SocorroMultiplo Then


                If diagnosticoPrimeira Then
                    CodTs = oRegrasRegAut.CodTs
                Else
                    CodCid10 = oRegrasRegAut.CodCid10
                End If

            ElseIf motivo = eMotivo.Transporte Then

                ' Transport calls use the DiagTransportes bit for the same choice, and they also
                ' take the transport reason and type from the rules.
                If diagnosticoTransporte Then
                    CodTs = oRegrasRegAut.CodTs
                Else
                    CodCid10 = oRegrasRegAut.CodCid10
                End If

                CodMotivoTransporte = oRegrasRegAut.CodMotivoTransporte
                CodTptran = oRegrasRegAut.CodTipoTransporte

            End If

        ElseIf servicoFluxo = eServicoFluxo.FluxoAutomatico Then
            Gravidade = oRegrasRegAut.Gravidade

            If motivo = eMotivo.Socorro OrElse motivo = eMotivo.SocorroMultiplo Then


                If diagnosticoPrimeira Then
                    CodTs = oRegrasRegAut.CodTs
                Else
                    CodCid10 = oRegrasRegAut.CodCid10
                End If

            ElseIf motivo = eMotivo.Transporte Then

                If diagnosticoTransporte Then
                    CodTs = oRegrasRegAut.CodTs
                Else
                    CodCid10 = oRegrasRegAut.CodCid10
                End If

                CodMotivoTransporte = oRegrasRegAut.CodMotivoTransporte
                CodTptran = oRegrasRegAut.CodTipoTransporte

            End If
        End If
        Return VerificaRegOuFluxoAutomatica
    End Function
End Class
