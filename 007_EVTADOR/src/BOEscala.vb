' Models one scale slot: a shift (Turno) that starts at HorarioInicio at one or more places (base,
' central, equipe, hospital), together with its allocated people and its observations. Each
' instance is bound to a BOEscalaGeracao when it is built. That generation's caches supply the
' Turno, the places, the allocations and the observations; the places fall back to loading through
' the related objects. Loading and saving go through DBEscala. The comma-separated Chave serves as
' display text, equality test and sort key, and Compare, CompareSomenteHorario, ValorHorario and
' PodeAlocar all split it on commas, so its field layout matters. Durations come from the Turno,
' either raw (DuracaoReal) or passed through calculation rules (DuracaoComputada), and they feed
' the clash test that PodeAlocar uses.
Imports TeldeRex

Public Class BOEscala

    ''' <summary>
    ''' Database selector copied onto each related object this class creates or reloads. It starts
    ''' at Producao. A change reaches a related object already held only when that object's getter
    ''' next decides to reload it.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    ''' <summary>
    ''' Comma-separated key. ToString returns it, and the comparison, numeric and training checks
    ''' split it on commas. PodeAlocar needs at least five fields in the checked escala's key.
    ''' </summary>
    Protected Friend _Chave As String
    ''' <summary>
    ''' Exposed read-only through ChaveNumerica. Nothing in this class writes it, and ZeraObjeto
    ''' leaves it as it is.
    ''' </summary>
    Protected Friend _ChaveNumerica As Double
    Protected Friend _CodEscalas As Integer?
    Protected Friend _CodTurno As Integer?
    Protected Friend _refCodTurno As BOTurno
    Protected Friend _Duracao As TimeSpan?
    Protected Friend _HorarioInicio As DateTime?
    Protected Friend _LotacaoCodBase As Integer?
    ''' <summary>
    ''' This field and the other _refLotacao fields hold the locally loaded objects that Base,
    ''' Central, Equipe and Hospital use when the generation cache has no entry. Carrega and
    ''' ZeraObjeto clear them so the next read reloads.
    ''' </summary>
    Protected Friend _refLotacaoCodBase As BOBase
    Protected Friend _LotacaoCodCentral As Integer?
    Protected Friend _refLotacaoCodCentral As BOCentral
    Protected Friend _LotacaoCodEquipe As Integer?
    Protected Friend _refLotacaoCodEquipe As BOEquipe
    Protected Friend _LotacaoCodHospital As Integer?
    Protected Friend _refLotacaoCodHospital As BOHospital
    Protected Friend _TipoLotacao As Integer?
    ''' <summary>
    ''' Set from the generation in the constructor. The CodGeracao property does not read this
    ''' field; it asks _Geracao directly.
    ''' </summary>
    Protected Friend _CodGeracao As Integer
    Protected Friend _Geracao As BOEscalaGeracao
    ''' <summary>
    ''' Filled lazily from the generation cache by Alocacoes, and PodeAlocar looks up person codes
    ''' among its keys. Nothing here means not loaded yet, not empty.
    ''' </summary>
    Protected Friend _Alocacoes As SortedDictionary(Of Integer, BOEscalaAlocacao)
    ''' <summary>
    ''' Filled lazily by Observacoes; Nothing means not loaded yet.
    ''' </summary>
    Protected Friend _Observacoes As SortedDictionary(Of Integer, BOEscalaObservacao)

    ''' <summary>
    ''' Returns the highest severity among one person's observations. "Grave" wins over "Media"
    ''' whatever order they are seen in. Any other severity text, or no observation for that
    ''' CodPessoa, gives an empty string. Observations whose Pessoa has another CodPessoa are
    ''' skipped.
    ''' </summary>
    Function ObservacaoGravidadeMaxima(ByVal CodPessoa As Integer) As String
        Dim retstr = String.Empty
        ' Used as a set of distinct Severidade values; the ContainsKey check keeps Add from
        ' throwing on a repeated severity.
        Dim theObservacoes As New Dictionary(Of String, String)
        For Each oEntry In Observacoes
            If oEntry.Value.Pessoa.CodPessoa <> CodPessoa Then
                Continue For
            End If
            If theObservacoes.ContainsKey(oEntry.Value.EscalaObservacaoTipo.Severidade) = False Then
                theObservacoes.Add(oEntry.Value.EscalaObservacaoTipo.Severidade,
                                   oEntry.Value.EscalaObservacaoTipo.Severidade)
            End If
        Next
        If theObservacoes.ContainsKey("Grave") = True Then
            retstr = "Grave"
        ElseIf theObservacoes.ContainsKey("Media") Then
            retstr = "Media"
        Else
            retstr = ""
        End If
        Return retstr
    End Function

    ''' <summary>
    ''' Makes the same Grave-over-Media choice as ObservacaoGravidadeMaxima, but returns the
    ''' ToString text of an observation with the winning severity instead of the severity name.
    ''' </summary>
    Function ObservacaoGravidadeMaximaDescricao(ByVal CodPessoa As Integer) As String
        Dim retstr = String.Empty
        Dim theObservacoes As New Dictionary(Of String, String)
        Dim theObservacoesDesc As New Dictionary(Of String, String)
        For Each oEntry In Observacoes
            If oEntry.Value.Pessoa.CodPessoa <> CodPessoa Then
                Continue For
            End If
            If theObservacoes.ContainsKey(oEntry.Value.EscalaObservacaoTipo.Severidade) = False Then
                theObservacoes.Add(oEntry.Value.EscalaObservacaoTipo.Severidade,
                                   oEntry.Value.EscalaObservacaoTipo.Severidade)
                ' Only the first observation seen for each severity is kept. Observacoes is a
                ' SortedDictionary, so that is the one with the lowest key: two Grave observations
                ' with keys 3 and 7 give the text of key 3.
                theObservacoesDesc.Add(oEntry.Value.EscalaObservacaoTipo.Severidade, oEntry.Value.ToString)
            End If
        Next
        If theObservacoes.ContainsKey("Grave") = True Then
            retstr = theObservacoesDesc("Grave")
        ElseIf theObservacoes.ContainsKey("Media") Then
            retstr = theObservacoesDesc("Media")
        Else
            retstr = ""
        End If
        Return retstr
    End Function

    ''' <summary>
    ''' Appends a labelled name for each place code that has a value, in the order base, central,
    ''' equipe, hospital, with no separator. A base named A plus an equipe named B gives
    ''' "BASE:AEQUIPE:B". With no code set the result is an empty string.
    ''' </summary>
    ReadOnly Property DescricaoLocalProblema As String
        Get
            Dim retstr = ""
            If LotacaoCodBase.HasValue = True Then
                retstr += "BASE:" & Base.Nome
            End If
            If LotacaoCodCentral.HasValue = True Then
                retstr += "CENTRAL:" & Central.Nome
            End If
            If LotacaoCodEquipe.HasValue = True Then
                retstr += "EQUIPE:" & Equipe.Nome
            End If
            If LotacaoCodHospital.HasValue = True Then
                retstr += "HOSPITAL:" & Hospital.Nome
            End If
            Return retstr
        End Get
    End Property

    ''' <summary>
    ''' Builds "&lt;place&gt; em dd/MM/yyyy às HH:mm até as HH:mm para &lt;function&gt;". When
    ''' several place codes are set, each later assignment overwrites the earlier one, so hospital
    ''' beats equipe, central and base. HorarioInicio and Turno must be set, because .Value and
    ''' Turno.FuncaoProfissional are read without checks.
    ''' </summary>
    ReadOnly Property DescricaoLonga As String
        Get
            Dim retstr = ""
            Dim LocalStr = ""
            If LotacaoCodBase.HasValue = True Then
                retstr = Base.Nome
            End If
            If LotacaoCodCentral.HasValue = True Then
                retstr = Central.Nome
            End If
            If LotacaoCodEquipe.HasValue = True Then
                retstr = Equipe.Nome
            End If
            If LotacaoCodHospital.HasValue = True Then
                retstr = Hospital.Nome
            End If
            LocalStr = HorarioInicio.Value.Day.ToString("00") & "/" & HorarioInicio.Value.Month.ToString("00") & "/" & HorarioInicio.Value.Year.ToString("0000") & " às " &
                        HorarioInicio.Value.Hour.ToString("00") & ":" & HorarioInicio.Value.Minute.ToString("00")
            ' The end time is the start plus DuracaoReal hours, and only hour and minute are
            ' printed. A start at 20:00 with 12 h prints "até as 08:00" with no change of day
            ' shown.
            LocalStr += " até as " & HorarioInicio.Value.AddHours(DuracaoReal).Hour.ToString("00") & ":" & HorarioInicio.Value.AddHours(DuracaoReal).Minute.ToString("00")
            Return retstr & " em " & LocalStr & " para " & Turno.FuncaoProfissional.Nome
        End Get
    End Property

    ''' <summary>
    ''' Works like DescricaoLocalProblema but without labels, so more than one set code runs the
    ''' names together.
    ''' </summary>
    ReadOnly Property DescricaoLocal As String
        Get
            Dim retstr = ""
            If LotacaoCodBase.HasValue = True Then
                retstr += Base.Nome
            End If
            If LotacaoCodCentral.HasValue = True Then
                retstr += Central.Nome
            End If
            If LotacaoCodEquipe.HasValue = True Then
                retstr += Equipe.Nome
            End If
            If LotacaoCodHospital.HasValue = True Then
                retstr += Hospital.Nome
            End If
            Return retstr
        End Get
    End Property

    ReadOnly Property DescricaoHorario As String
        Get
            ' The "00" format only sets a minimum width, so the year still prints in full rather
            ' than cut to two digits. It needs HorarioInicio set, because .Value on an empty
            ' nullable throws.
            Return HorarioInicio.Value.Day.ToString("00") & "/" & HorarioInicio.Value.Month.ToString("00") & "/" & HorarioInicio.Value.Year.ToString("00") & " " & HorarioInicio.Value.Hour.ToString("00") & ":" & HorarioInicio.Value.Minute.ToString("00")
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string unless a start time, at least one place code and a cached Turno are
    ''' all present. Otherwise it gives the function name, the labelled places and the start date,
    ''' ending in a trailing space.
    ''' </summary>
    ReadOnly Property DescricaoCompleta As String
        Get
            Dim retStr As String = ""
            If HorarioInicio.HasValue = False Then
                Return ""
            End If
            If LotacaoCodBase.HasValue = False And LotacaoCodCentral.HasValue = False And LotacaoCodEquipe.HasValue = False And LotacaoCodHospital.HasValue = False Then
                Return ""
            End If
            If Turno Is Nothing Then
                Return ""
            End If
            retStr += Turno.FuncaoProfissional.Nome + " em "
            retStr += DescricaoLocalProblema + " ,"
            retStr += HorarioInicio.Value.Day.ToString("00") & "/" & HorarioInicio.Value.Month.ToString("00") & "/" & HorarioInicio.Value.Year.ToString("00") & " "
            Return retStr
        End Get
    End Property

    ReadOnly Property Descricao As String
        Get
            ' Joins the grid text of the shift schedule with the start date and a four-digit year.
            ' Turno and HorarioInicio must both be set.
            Return Turno.TurnoHorario.ValorParaGrid + " do dia " + _HorarioInicio.Value.Day.ToString("00") + "/" + _HorarioInicio.Value.Month.ToString("00") + "/" + _HorarioInicio.Value.Year.ToString("0000")
        End Get
    End Property

    ReadOnly Property CodGeracao As Integer
        Get
            ' Follows whatever _Geracao currently holds, so it can differ from _CodGeracao if the
            ' field is replaced later.
            Return _Geracao.CodEscalasGeracao
        End Get
    End Property

    ReadOnly Property Geracao As BOEscalaGeracao
        Get
            Return _Geracao
        End Get
    End Property

    ''' <summary>
    ''' Loads on first read and then keeps returning the same dictionary. The generation cache is
    ''' not asked again unless _Observacoes is reset to Nothing.
    ''' </summary>
    ReadOnly Property Observacoes As SortedDictionary(Of Integer, BOEscalaObservacao)
        Get
            If _Observacoes Is Nothing Then
                CarregaObservacoes()
            End If
            Return _Observacoes
        End Get
    End Property

    ''' <summary>
    ''' Uses the same lazy pattern as Observacoes. Salva, PodeAlocar and
    ''' NumeroAlocacoesSemTreinamento all read through here, so any of them can trigger the load.
    ''' </summary>
    ReadOnly Property Alocacoes As SortedDictionary(Of Integer, BOEscalaAlocacao)
        Get
            If _Alocacoes Is Nothing Then
                CarregaAlocacoes()
            End If
            Return _Alocacoes
        End Get
    End Property


    Public Shared Function CarregaArray(ByVal Filtro As FiltroEscala, ByRef theEscalaGeracao As BOEscalaGeracao, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As BOEscala()
        ' Shared entry point that passes the filter, the generation, the row limit and the
        ' transaction object straight to DBEscala.CarregaArray. The generation is passed ByRef, so
        ' the callee may replace the caller's reference.
        Return DBEscala.CarregaArray(Filtro, theEscalaGeracao, nMaxReg, Trans)
    End Function

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property


    ''' <summary>
    ''' Chave din : Escala
    ''' </summary>
    ''' <value>Max Size = 1000</value>
    ''' <returns>Nvarchar</returns>
    Public Property Chave() As String
        Get
            Return _Chave
        End Get
        Set(ByVal Value As String)
            ' Rejects keys longer than 1000 characters with a localized message. A Nothing value
            ' fails on .Length before it can be stored.
            If Value.Length > 1000 Then
                Throw New System.ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEscalasColCHAVE"), "1000", Value))
            End If
            _Chave = Value
        End Set
    End Property


    ''' <summary>
    ''' Chave din : Escala Query 
    ''' </summary>
    ''' <returns>Number(15, 2)</returns>
    ReadOnly Property ChaveNumerica() As Double
        Get
            Return _ChaveNumerica
        End Get
    End Property

    ''' <summary>
    ''' PK Pk_Escalas Pessoa Identity Pessoa,CodEscalas 
    ''' </summary>
    ''' <returns>Int</returns>
    Public Property CodEscalas() As Integer?
        Get
            Return _CodEscalas
        End Get
        Set(ByVal Value As Integer?)
            _CodEscalas = Value
        End Set
    End Property


    ''' <summary>
    ''' FK Escalas_Turno 041 Pessoa UQ_Turno,CodTurno  1
    ''' </summary>
    ''' <returns>Int</returns>
    Public Property CodTurno() As Integer?
        Get
            Return _CodTurno
        End Get
        Set(ByVal Value As Integer?)
            _CodTurno = Value
        End Set
    End Property

    Public ReadOnly Property Turno As BOTurno
        Get
            ' The turno comes only from the generation's cache; there is no per-object load. A
            ' code missing from the cache, or no CodTurno, yields Nothing, and members that
            ' dereference Turno then throw.
            If ((Geracao IsNot Nothing) And _CodTurno.HasValue) Then
                Dim cachedValue = Geracao.CacheTurnos(_CodTurno)
                If cachedValue IsNot Nothing Then
                    Return cachedValue
                End If
            End If
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Data Horário de Expediente
    ''' </summary>
    ''' <returns>TimeSpan</returns>
    Public Property Duracao As TimeSpan?
        Get
            ' DuracaoReal, DuracaoComputada and the clash test do not read this stored Duracao;
            ' they take the length from Turno.
            Return _Duracao
        End Get
        Set(value As TimeSpan?)
            _Duracao = value
        End Set
    End Property


    ''' <summary>
    ''' Data Horário Início Expediente
    ''' </summary>
    ''' <returns>DateTime</returns>
    Public Property HorarioInicio() As DateTime?
        Get
            Return _HorarioInicio
        End Get
        Set(ByVal Value As DateTime?)
            _HorarioInicio = Value
        End Set
    End Property


    ''' <summary>
    ''' FK1 Fk2 Base Pessoa Pessoa,LotacaoCodBase
    ''' </summary>
    ''' <returns>Int</returns>
    Public Property LotacaoCodBase() As Integer?
        Get
            Return _LotacaoCodBase
        End Get
        Set(ByVal Value As Integer?)
            _LotacaoCodBase = Value
        End Set
    End Property

    Public ReadOnly Property Base As BOBase
        Get
            ' Lookup order: the generation cache first. Failing that, the local _refLotacaoCodBase
            ' is used and reloaded through BOBase.Carrega whenever it is missing, its CodBase is
            ' empty, or its CodBase differs from LotacaoCodBase. With no LotacaoCodBase a fresh
            ' empty BOBase is returned, so callers get an object, not Nothing.
            If (Geracao IsNot Nothing) And (_LotacaoCodBase.HasValue = True) Then
                Dim cachedValue = Geracao.CacheBase(_LotacaoCodBase)
                If cachedValue IsNot Nothing Then
                    Return cachedValue
                End If
            End If
            Dim Carrega = False
            If _refLotacaoCodBase Is Nothing Then
                _refLotacaoCodBase = New BOBase
                _refLotacaoCodBase.CurrentDB = _DefaultDB
                Carrega = True
            End If
            If Carrega = False And (Not _LotacaoCodBase.HasValue) Then
                Carrega = True
            End If
            If Carrega = False And (Not _refLotacaoCodBase.CodBase.HasValue) Then
                Carrega = True
            End If
            ' At this point Carrega is still False only when the held object already carries the
            ' same code. For example, LotacaoCodBase 5 with a loaded CodBase of 5 is reused, while
            ' changing the code to 6 reloads into the same instance.
            If Carrega = False Then
                If _refLotacaoCodBase.CodBase.Value <> _LotacaoCodBase.Value Then
                    Carrega = True
                End If
            End If
            If Carrega Then
                If Not _LotacaoCodBase.HasValue Then
                    _refLotacaoCodBase = New BOBase
                    _refLotacaoCodBase.CurrentDB = _DefaultDB
                Else
                    _refLotacaoCodBase.CurrentDB = _DefaultDB
                    ' The result of Carrega is not checked; the same instance is returned either
                    ' way.
                    _refLotacaoCodBase.Carrega(_LotacaoCodBase)
                End If
            End If
            Return _refLotacaoCodBase
        End Get
    End Property


    ''' <summary>
    ''' FK1 Fk2 Central Pessoa Pessoa,LotacaoCodCentral
    ''' </summary>
    ''' <returns>Int</returns>
    Public Property LotacaoCodCentral() As Integer?
        Get
            Return _LotacaoCodCentral
        End Get
        Set(ByVal Value As Integer?)
            _LotacaoCodCentral = Value
        End Set
    End Property

    Public ReadOnly Property Central As BOCentral
        Get
            ' Follows the same lookup and reload rules as Base, applied to LotacaoCodCentral and
            ' BOCentral.
            If (Geracao IsNot Nothing) And (_LotacaoCodCentral.HasValue = True) Then
                Dim cachedValue = Geracao.CacheCentral(_LotacaoCodCentral)
                If cachedValue IsNot Nothing Then
                    Return cachedValue
                End If
            End If
            Dim Carrega = False
            If _refLotacaoCodCentral Is Nothing Then
                _refLotacaoCodCentral = New BOCentral
                _refLotacaoCodCentral.CurrentDB = _DefaultDB
                Carrega = True
            End If
            If Carrega = False And (Not _LotacaoCodCentral.HasValue) Then
                Carrega = True
            End If
            If Carrega = False And (Not _refLotacaoCodCentral.CodCentral.HasValue) Then
                Carrega = True
            End If
            If Carrega = False Then
                If _refLotacaoCodCentral.CodCentral.Value <> _LotacaoCodCentral.Value Then
                    Carrega = True
                End If
            End If
            If Carrega Then
                If Not _LotacaoCodCentral.HasValue Then
                    _refLotacaoCodCentral = New BOCentral
                    _refLotacaoCodCentral.CurrentDB = _DefaultDB
                Else
                    _refLotacaoCodCentral.CurrentDB = _DefaultDB
                    _refLotacaoCodCentral.Carrega(_LotacaoCodCentral)
                End If
            End If
            Return _refLotacaoCodCentral
        End Get
    End Property


    ''' <summary>
    ''' FK1 Fk2 Equipe Pessoa Pessoa,LotacaoCodEquipe
    ''' </summary>
    ''' <returns>Int</returns>
    Public Property LotacaoCodEquipe() As Integer?
        Get
            Return _LotacaoCodEquipe
        End Get
        Set(ByVal Value As Integer?)
            _LotacaoCodEquipe = Value
        End Set
    End Property

    Public ReadOnly Property Equipe As BOEquipe
        Get
            ' Follows the same lookup and reload rules as Base, applied to LotacaoCodEquipe and
            ' BOEquipe.
            If (Geracao IsNot Nothing) And (_LotacaoCodEquipe.HasValue = True) Then
                Dim cachedValue = Geracao.CacheEquipe(_LotacaoCodEquipe)
                If cachedValue IsNot Nothing Then
                    Return cachedValue
                End If
            End If
            Dim Carrega = False
            If _refLotacaoCodEquipe Is Nothing Then
                _refLotacaoCodEquipe = New BOEquipe
                _refLotacaoCodEquipe.CurrentDB = _DefaultDB
                Carrega = True
            End If
            If Carrega = False And (Not _LotacaoCodEquipe.HasValue) Then
                Carrega = True
            End If
            If Carrega = False And (Not _refLotacaoCodEquipe.CodEquipe.HasValue) Then
                Carrega = True
            End If
            If Carrega = False Then
                If _refLotacaoCodEquipe.CodEquipe.Value <> _LotacaoCodEquipe.Value Then
                    Carrega = True
                End If
            End If
            If Carrega Then
                If Not _LotacaoCodEquipe.HasValue Then
                    _refLotacaoCodEquipe = New BOEquipe
                    _refLotacaoCodEquipe.CurrentDB = _DefaultDB
                Else
                    _refLotacaoCodEquipe.CurrentDB = _DefaultDB
                    _refLotacaoCodEquipe.Carrega(_LotacaoCodEquipe)
                End If
            End If
            Return _refLotacaoCodEquipe
        End Get
    End Property


    ''' <summary>
    ''' FK1 Fk2 Hospital Pessoa Pessoa,LotacaoCodHospital
    ''' </summary>
    ''' <returns>Int</returns>
    Public Property LotacaoCodHospital() As Integer?
        Get
            Return _LotacaoCodHospital
        End Get
        Set(ByVal Value As Integer?)
            _LotacaoCodHospital = Value
        End Set
    End Property

    Public ReadOnly Property Hospital As BOHospital
        Get
            ' Follows the same lookup and reload rules as Base, applied to LotacaoCodHospital and
            ' BOHospital.
            If (Geracao IsNot Nothing) And (_LotacaoCodHospital.HasValue = True) Then
                Dim cachedValue = Geracao.CacheHospital(_LotacaoCodHospital)
                If cachedValue IsNot Nothing Then
                    Return cachedValue
                End If
            End If
            Dim Carrega = False
            If _refLotacaoCodHospital Is Nothing Then
                _refLotacaoCodHospital = New BOHospital
                _refLotacaoCodHospital.CurrentDB = _DefaultDB
                Carrega = True
            End If
            If Carrega = False And (Not _LotacaoCodHospital.HasValue) Then
                Carrega = True
            End If
            If Carrega = False And (Not _refLotacaoCodHospital.CodHospital.HasValue) Then
                Carrega = True
            End If
            If Carrega = False Then
                If _refLotacaoCodHospital.CodHospital.Value <> _LotacaoCodHospital.Value Then
                    Carrega = True
                End If
            End If
            If Carrega Then
                If Not _LotacaoCodHospital.HasValue Then
                    _refLotacaoCodHospital = New BOHospital
                    _refLotacaoCodHospital.CurrentDB = _DefaultDB
                Else
                    _refLotacaoCodHospital.CurrentDB = _DefaultDB
                    _refLotacaoCodHospital.Carrega(_LotacaoCodHospital)
                End If
            End If
            Return _refLotacaoCodHospital
        End Get
    End Property

    ''' <summary>
    ''' Tipo de lotação da Escala.
    ''' </summary>
    ''' <returns>Int</returns>
    Public Property TipoLotacao() As Integer?
        Get
            Return _TipoLotacao
        End Get
        Set(ByVal Value As Integer?)
            _TipoLotacao = Value
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' Returns the raw key, which is Nothing before any assignment and empty after ZeraObjeto.
        Return _Chave
    End Function

    ''' <summary>
    ''' Counts the allocations whose CodEscalaAbreviatura is not Treinamento. PodeAlocar compares
    ''' this count with Turno.QtdProf, so trainees never take up a place.
    ''' </summary>
    Public Function NumeroAlocacoesSemTreinamento() As Integer
        Dim nRet As Integer = 0
        For Each aloc In Alocacoes
            If aloc.Value.CodEscalaAbreviatura = eAbreviaturas.Treinamento Then
                Continue For
            End If
            nRet += 1
        Next
        Return nRet
    End Function


    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first failure. A trainee already trained at
    ''' that place therefore reports JaFoiTreinadoNesseLocal before any duplicate check is reached.
    ''' Capacity and the existing allocation list are read from Me; supervision, absence, duplicate
    ''' and clash checks use theAlocacaoToCheck.
    ''' </summary>
    Public Function PodeAlocar(ByVal thePessoa As BOPessoa, ByVal theAlocacaoToCheck As BOEscala) As ResultadoTesteDeAlocacao
        If thePessoa.PessoaEmTreinamento Then
            Dim SplitChave = theAlocacaoToCheck.Chave.Split(",")
            ' Training is recorded per place as the third and fifth key fields joined by a comma,
            ' so a key "a,b,c,d,e" is looked up as "c,e".
            If thePessoa.Treinamentos.ContainsKey(SplitChave(2) & "," & SplitChave(4)) Then
                Return ResultadoTesteDeAlocacao.JaFoiTreinadoNesseLocal
            End If
        Else
            ' Only non-trainees are held to capacity, and only an exact match counts as full: with
            ' QtdProf 3 and three non-training allocations the answer is EstamosCheios.
            If Turno.QtdProf = NumeroAlocacoesSemTreinamento() Then
                Return ResultadoTesteDeAlocacao.EstamosCheios
            End If
        End If

        If theAlocacaoToCheck.Turno.CodEscalaAbreviatura = eAbreviaturas.Base Then
            ' Boolean.Parse throws unless the entry text is "True" or "False" (any case,
            ' surrounding spaces allowed).
            If Boolean.Parse(thePessoa._theDicionario("PERMITE_SUPERVISAO")) = False Then
                Return ResultadoTesteDeAlocacao.NãoPodeFazerSupervisãoBase
            End If
        End If

        If thePessoa.IsPessoaAfastada(theAlocacaoToCheck.HorarioInicio) Then
            Return ResultadoTesteDeAlocacao.PessoaAfastada
        End If

        If thePessoa.EscalasAlocadas.ContainsKey(theAlocacaoToCheck.Chave) Then
            Return ResultadoTesteDeAlocacao.ElaJaEstáNessaEscala
        End If

        If Alocacoes.ContainsKey(thePessoa.CodPessoa) Then
            Return ResultadoTesteDeAlocacao.ElaJaEstáNessaEscala
        End If

        ' Each escala the person already holds is tested twice. An identical start always clashes;
        ' otherwise IntersectaNoMesmoHorario decides from overlapping times and a shared place.
        If thePessoa.EscalasAlocadas.Count > 0 Then
            For Each oEntry In thePessoa.EscalasAlocadas
                If (oEntry.Value.HorarioInicio = theAlocacaoToCheck.HorarioInicio) Then
                    Return ResultadoTesteDeAlocacao.ElaJaEstaAlocadaNesseHorarioEmOutraEscala
                End If
                If oEntry.Value.IntersectaNoMesmoHorario(theAlocacaoToCheck) = True Then
                    Return ResultadoTesteDeAlocacao.ElaJaEstaAlocadaNesseHorarioEmOutraEscala
                End If
            Next
        End If
        Return ResultadoTesteDeAlocacao.PodeAlocar
    End Function

    ''' <summary>
    ''' Joins every key field after the first and parses the result as one number: a key "9,08,30"
    ''' gives "0830", that is 830. It throws when the joined text is not a number.
    ''' </summary>
    Function ValorHorario() As Double
        Dim theHor = Chave.Split(",")
        Dim retStr As String = ""
        For idx = 1 To theHor.Length - 1
            retStr = retStr + theHor(idx)
        Next
        Return Double.Parse(retStr)
    End Function

    ''' <summary>
    ''' Orders by the key fields after the first, read as one number as in ValorHorario. It returns
    ''' 1 when toCompare's number is larger: with this key "1,08,00" (800) and the other "2,09,00"
    ''' (900) the result is 1.
    ''' </summary>
    Function CompareSomenteHorario(ByVal toCompare As BOEscala) As Integer
        Dim SplitToCMP = toCompare.Chave.Split(",")
        Dim SplitTOC = Chave.Split(",")
        Dim DblToCmp As Double
        Dim DblToC As Double
        Dim tmpCmp As String = ""
        Dim tmpC As String = ""
        Dim idx As Integer

        ' Equal keys return 0 before any parsing, so identical non-numeric keys do not throw.
        If Chave = toCompare.Chave Then
            Return 0
        End If
        For idx = 1 To SplitToCMP.Length - 1
            tmpCmp += SplitToCMP(idx)
        Next
        For idx = 1 To SplitTOC.Length - 1
            tmpC += SplitTOC(idx)
        Next
        DblToCmp = Double.Parse(tmpCmp)
        DblToC = Double.Parse(tmpC)
        If DblToCmp > DblToC Then
            Return 1
        End If
        If DblToCmp < DblToC Then
            Return -1
        End If
        If DblToCmp = DblToC Then
            Return 0
        End If
        Return 0
    End Function


    ''' <summary>
    ''' Works like CompareSomenteHorario but includes the first field, so "1,08,00" reads as 10800
    ''' and "2,08,00" as 20800, and the first field dominates the order.
    ''' </summary>
    Function Compare(ByVal toCompare As BOEscala) As Integer
        Dim SplitToCMP = toCompare.Chave.Split(",")
        Dim SplitTOC = Chave.Split(",")
        Dim DblToCmp As Double
        Dim DblToC As Double
        Dim tmpCmp As String = ""
        Dim tmpC As String = ""
        Dim idx As Integer

        If Chave = toCompare.Chave Then
            Return 0
        End If
        For idx = 0 To SplitToCMP.Length - 1
            tmpCmp += SplitToCMP(idx)
        Next
        For idx = 0 To SplitTOC.Length - 1
            tmpC += SplitTOC(idx)
        Next
        DblToCmp = Double.Parse(tmpCmp)
        DblToC = Double.Parse(tmpC)
        If DblToCmp > DblToC Then
            Return 1
        End If
        If DblToCmp < DblToC Then
            Return -1
        End If
        If DblToCmp = DblToC Then
            Return 0
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Clears the key, the codes, the time fields and the held related objects. _Alocacoes,
    ''' _Observacoes, _Geracao, _ChaveNumerica and _DefaultDB keep their values.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Chave = String.Empty
        _CodEscalas = Nothing
        _CodTurno = Nothing
        _refCodTurno = Nothing
        _Duracao = Nothing
        _HorarioInicio = Nothing
        _LotacaoCodBase = Nothing
        _refLotacaoCodBase = Nothing
        _LotacaoCodCentral = Nothing
        _refLotacaoCodCentral = Nothing
        _LotacaoCodEquipe = Nothing
        _refLotacaoCodEquipe = Nothing
        _LotacaoCodHospital = Nothing
        _refLotacaoCodHospital = Nothing
        _TipoLotacao = Nothing
    End Sub

    Public Function Carrega(ByVal CodEscalas As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        ' DBEscala fills this object for the given code; the held related objects are then dropped
        ' so Base, Central, Equipe and Hospital reload against the new codes on next read.
        ' DBEscala's result is returned unchanged.
        Dim ret As Boolean = DBEscala.Carrega(Me, CodEscalas, Trans)
        _refCodTurno = Nothing
        _refLotacaoCodBase = Nothing
        _refLotacaoCodCentral = Nothing
        _refLotacaoCodEquipe = Nothing
        _refLotacaoCodHospital = Nothing
        Return ret
    End Function

    Public Shared Sub BulkSave(ByVal theEscalasToSave As BOEscala(), ByVal CodEscalaGeracao As Integer)
        ' Shared pass-through that hands the whole array and the generation code to
        ' DBEscala.BulkSave.
        Call DBEscala.BulkSave(theEscalasToSave, CodEscalaGeracao)
    End Sub


    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' Required fields are checked in the order Chave, CodTurno, Duracao, HorarioInicio,
        ' TipoLotacao, and the first missing one raises a localized error; place codes are not
        ' required. In VB a Nothing string equals String.Empty, so an unset key is rejected too.
        If _Chave = String.Empty Then
            Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasColCHAVE")))
        End If
        If _CodTurno Is Nothing Then
            Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasColCOD_TURNO")))
        End If
        If _Duracao Is Nothing Then
            Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasColDURACAO")))
        End If
        If _HorarioInicio Is Nothing Then
            Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasColHORARIO_INICIO")))
        End If
        If _TipoLotacao Is Nothing Then
            Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasColTIPO_LOTACAO")))
        End If
        ' The escala is saved first and each allocation is then stamped with CodEscalas, so any
        ' value DBEscala.Salva sets on this object reaches the allocations. All of them share the
        ' same Trans, and reading Alocacoes here loads it from the generation cache if needed.
        DBEscala.Salva(Me, Trans)
        For Each parEntry In Alocacoes
            parEntry.Value.CodEscalas = Me.CodEscalas
            parEntry.Value.Salva(Trans)
        Next
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Only an escala with a CodEscalas can be removed; otherwise a localized error is thrown
        ' before DBEscala is called.
        If _CodEscalas Is Nothing Then
            Throw New System.ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabESCALASSingular").ToLower))
        End If
        DBEscala.Remove(Me, Trans)
    End Sub

    Private Sub CarregaObservacoes()
        ' Takes the dictionary the generation cache holds for this CodEscalas and substitutes an
        ' empty one when there is none, so Observacoes never returns Nothing.
        _Observacoes = Geracao.CacheObservacoes(CodEscalas)
        If _Observacoes Is Nothing Then
            _Observacoes = New SortedDictionary(Of Integer, BOEscalaObservacao)
        End If
    End Sub

    Private Sub CarregaAlocacoes()
        ' Uses the same cache-or-empty rule as CarregaObservacoes, so Alocacoes never returns
        ' Nothing.
        _Alocacoes = Geracao.CacheAlocacoes(CodEscalas)
        If _Alocacoes Is Nothing Then
            _Alocacoes = New SortedDictionary(Of Integer, BOEscalaAlocacao)
        End If
    End Sub

    ''' <summary>
    ''' Carrega as tabelas Filhas 
    ''' Alocacoes as SortedDictionary(Of Integer, BOEscalaAlocacao)
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CarregaFilhos()
        ' Loads only the allocations; observations stay lazy until Observacoes is read.
        CarregaAlocacoes()
    End Sub

    Public Sub New(ByVal theGeracao As BOEscalaGeracao)
        ' A generation is mandatory and passing Nothing throws. This is what lets
        ' CarregaObservacoes and CarregaAlocacoes read Geracao without a check.
        If theGeracao Is Nothing Then
            Throw New Exception("Error")
        End If
        _Geracao = theGeracao
        If theGeracao IsNot Nothing Then
            _CodGeracao = theGeracao.CodEscalasGeracao
        End If
    End Sub

    Sub AlocarPessoa(ByVal thePessoa As BOPessoa)
        ' Passes this escala and the person straight to DBEscala. PodeAlocar is not called here.
        DBEscala.AlocarPessoa(Me, thePessoa)
    End Sub

    Sub DesalocarPessoa(ByVal thePessoa As BOPessoa)
        DBEscala.DesalocarPessoa(Me, thePessoa)
    End Sub

    ''' <summary>
    ''' Clash test for two shifts. The other shift's length comes from its DuracaoReal. For this
    ''' shift, any TipoTurno other than 0, including no value, takes DuracaoTurno here, whereas
    ''' DuracaoReal and DuracaoComputada read it only for 1.
    ''' </summary>
    Function IntersectaNoMesmoHorario(ByVal theEscalaTocheck As BOEscala) As Boolean
        Dim tDuracao As Double
        Dim tCompTurno As Integer?

        tCompTurno = Turno.TipoTurno
        If tCompTurno = 0 Then
            tDuracao = Turno.TurnoHorario.Duracao
        Else
            tCompTurno = Turno.DuracaoTurno
            tDuracao = tCompTurno.Value
        End If

        ' Cases treated as no clash: the other shift starts at or after this one ends, or
        ' ends at or before this one starts. For a 12 h shift from 08:00, a start at 20:00
        ' or a shift ending by 08:00 is not a clash, but a start at 10:00 is.
        Dim compEsc1Esc2 = (theEscalaTocheck.HorarioInicio.Value >= HorarioInicio) And (theEscalaTocheck.HorarioInicio.Value >= HorarioInicio.Value.AddHours(tDuracao))
        Dim compEsc2Esc1 = ((theEscalaTocheck.HorarioInicio.Value <= HorarioInicio) And (theEscalaTocheck.HorarioInicio.Value.AddHours(theEscalaTocheck.DuracaoReal) <= HorarioInicio))
        If (compEsc1Esc2 = True) Or (compEsc2Esc1 = True) Then
            Return False
        Else
            ' Overlapping times count as a clash only when a place is shared, tested in the order
            ' base, equipe, hospital, central. In VB a comparison where either code is Nothing is
            ' not True, so two escalas without a base do not match on base.
            If LotacaoCodBase = theEscalaTocheck.LotacaoCodBase Then
                Return True
            ElseIf LotacaoCodEquipe = theEscalaTocheck.LotacaoCodEquipe Then
                Return True
            ElseIf LotacaoCodHospital = theEscalaTocheck.LotacaoCodHospital Then
                Return True
            ElseIf LotacaoCodCentral = theEscalaTocheck.LotacaoCodCentral Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    Default Public ReadOnly Property DuracaoComputada(ByVal CodPessoa As Integer) As Double
        Get
            ' Default indexed property, so escala(CodPessoa) returns a duration. It starts from
            ' the same base duration as DuracaoReal and passes it through each calculation rule
            ' cached for that person on BOEscalaGeracao.LatestEscala, not on this escala's own
            ' Geracao.
            Dim aRegras As New SortedDictionary(Of Integer, clsRegraParaProcessamento)
            Dim cRegras As New SortedDictionary(Of Integer, BOEscalaRegraEntidade)
            Dim dRegras As New SortedDictionary(Of Integer, BOEscalaRegra)
            Dim eRegras As New SortedDictionary(Of Integer, Integer)
            Dim cDuracao As Double
            Dim tCompTurno As Integer?

            tCompTurno = Turno.TipoTurno
            If tCompTurno = 1 Then
                tCompTurno = Turno.DuracaoTurno
                cDuracao = tCompTurno.Value
            ElseIf tCompTurno = 0 Then
                cDuracao = Turno.TurnoHorario.Duracao
            End If

            For Each oEntry In BOEscalaGeracao.LatestEscala.CacheRegrasCalculo(CodPessoa)
                ' Each CodEscalasRegras is applied once, with eRegras serving as a seen-set. Each
                ' rule receives the previous result, so the rules chain in the cache's iteration
                ' order.
                If eRegras.ContainsKey(oEntry.Value.EscalaRegra.CodEscalasRegras) = False Then
                    eRegras.Add(oEntry.Value.EscalaRegra.CodEscalasRegras, 0)
                    ' The rule class is named by text: its trimmed Classe is created
                    ' case-insensitively from the entry assembly, with the cache entry and two
                    ' Nothings as constructor arguments, and calcula is then called late-bound. A
                    ' name the entry assembly lacks makes CreateInstance return Nothing.
                    Dim RegraCalc = Reflection.Assembly.GetEntryAssembly().CreateInstance(Trim(oEntry.Value.EscalaRegra.Classe), True,
                                                                       Reflection.BindingFlags.CreateInstance, Nothing,
                                                                       New Object() {oEntry.Value, Nothing, Nothing}, Nothing, Nothing)
                    cDuracao = RegraCalc.calcula(cDuracao, Me)
                End If
            Next
            Return cDuracao
        End Get
    End Property

    Public ReadOnly Property DuracaoReal() As Double
        Get
            ' Gives the shift length in hours without any rules: DuracaoTurno for TipoTurno 1,
            ' TurnoHorario.Duracao for 0, and 0 for any other value or none. For example,
            ' TipoTurno 1 with DuracaoTurno 12 gives 12, so a 07:00 start ends at 19:00 in
            ' DescricaoLonga.
            Dim tCompTurno As Integer?
            Dim cDuracao As Double

            tCompTurno = Turno.TipoTurno
            If tCompTurno = 1 Then
                tCompTurno = Turno.DuracaoTurno
                cDuracao = tCompTurno.Value
            ElseIf tCompTurno = 0 Then
                cDuracao = Turno.TurnoHorario.Duracao
            End If
            Return cDuracao
        End Get
    End Property


End Class
