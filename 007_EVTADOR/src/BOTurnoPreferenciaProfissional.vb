' Holds one professional's shift preference: the person and shift it refers to, a weekday bitmask,
' a weight, rest and duration values, lotação codes and a timestamp. Loading, listing, saving and
' removal are handed to DBTurnoPreferenciaProfissional. Pessoa and Turno build and cache BOPessoa
' and BOTurno objects on demand, keyed by _CodPessoa and _CodTurno, and reload them whenever the
' cached key no longer matches; Carrega drops both caches after each load. The seven day
' properties read DiaSemana bit by bit. EscalaEstaNoDiaCorreto reads those flags from the person's
' indexed preferences to test whether an escala starts on a preferred weekday.
Imports System
Imports System.Data.Common
Imports TrueDAL
Imports TeldeRex

Public Class BOTurnoPreferenciaProfissional

#Region " Propriedades "
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property

    Property CodPessoa() As Nullable(Of Integer)
        Get
            Return _CodPessoa
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodPessoa = Value
        End Set
    End Property

    Public Property Duracao As Integer
        Get
            ' The getter reads .Value, so it throws InvalidOperationException while _Duracao is
            ' unset, and ZeraObjeto does not clear it.
            Return _Duracao.Value
        End Get
        Set(ByVal Value As Integer)
            _Duracao = Value
        End Set
    End Property

    Public Property TempoDescanso() As Integer
        Get
            ' Like Duracao, this throws while _TempoDescanso is unset.
            Return _TempoDescanso.Value
        End Get
        Set(ByVal Value As Integer)
            _TempoDescanso = Value
        End Set
    End Property

    ReadOnly Property Pessoa() As BOPessoa
        Get
            ' Carrega stays False only when a cached object exists, both keys are set and they
            ' match, and only then is the cached BOPessoa returned without a database read. For
            ' example, _CodPessoa 5 with a cached person whose CodPessoa is 3 leads to Carrega(5).
            Dim Carrega As Boolean = False

            ' Testa se objeto já foi instaciado
            If _refCodPessoa Is Nothing Then
                _refCodPessoa = New BOPessoa
                _refCodPessoa.CurrentDB = _DefaultDB
                Carrega = True
            End If

            ' Testa se existe a chave extrangeira
            If Not Carrega And Not _CodPessoa.HasValue Then
                ' With no foreign key a blank BOPessoa is built below, so every access without a
                ' key returns a new empty object.
                Carrega = True
            End If

            ' Testa se o ojeto já está carregado
            If Not Carrega And Not _refCodPessoa.CodPessoa.HasValue Then
                Carrega = True
            End If

            If Not Carrega Then
                ' Testa se o ojeto está carregado corretamente
                If _refCodPessoa.CodPessoa.Value <> _CodPessoa.Value Then
                    Carrega = True
                End If
            End If

            If Carrega Then
                If Not _CodPessoa.HasValue Then
                    _refCodPessoa = New BOPessoa
                    _refCodPessoa.CurrentDB = _DefaultDB
                Else
                    ' CurrentDB is copied before loading so the person is read from the same
                    ' database as this preference; the Boolean result of Carrega is not checked.
                    _refCodPessoa.CurrentDB = _DefaultDB
                    _refCodPessoa.Carrega(_CodPessoa.Value, Nothing)
                End If
            End If

            Return _refCodPessoa
        End Get
    End Property

    Property CodTpp() As Nullable(Of Integer)
        Get
            Return _CodTpp
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodTpp = Value
        End Set
    End Property

    Property CodTurno() As Nullable(Of Integer)
        Get
            Return _CodTurno
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodTurno = Value
        End Set
    End Property

    Public ReadOnly Property Turno() As BOTurno
        Get
            ' Follows the same caching rules as Pessoa, keyed by _CodTurno, and every new BOTurno
            ' is built with BOEscalaGeracao.LatestEscala.
            Dim Carrega As Boolean = False

            ' Testa se objeto já foi instaciado
            If _refCodTurno Is Nothing Then
                _refCodTurno = New BOTurno(BOEscalaGeracao.LatestEscala)
                _refCodTurno.CurrentDB = _DefaultDB
                Carrega = True
            End If

            ' Testa se existe a chave extrangeira
            If Not Carrega And Not _CodTurno.HasValue Then
                Carrega = True
            End If

            ' Testa se o ojeto já está carregado
            If Not Carrega And Not _refCodTurno.CodTurno.HasValue Then
                Carrega = True
            End If

            If Not Carrega Then
                ' Testa se o ojeto está carregado corretamente
                If _refCodTurno.CodTurno.Value <> _CodTurno.Value Then
                    Carrega = True
                End If
            End If

            If Carrega Then
                If Not _CodTurno.HasValue Then
                    _refCodTurno = New BOTurno(BOEscalaGeracao.LatestEscala)
                    _refCodTurno.CurrentDB = _DefaultDB
                Else
                    _refCodTurno.CurrentDB = _DefaultDB
                    _refCodTurno.Carrega(_CodTurno.Value, Nothing)
                End If
            End If

            Return _refCodTurno
        End Get
    End Property

    Property ComDescanso() As Nullable(Of Boolean)
        Get
            Return _ComDescanso
        End Get
        Set(ByVal Value As Nullable(Of Boolean))
            _ComDescanso = Value
        End Set
    End Property

    Property DiaSemana() As Nullable(Of Integer)
        Get
            Return _DiaSemana
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _DiaSemana = Value
        End Set
    End Property

    Public ReadOnly Property Segunda As Boolean
        Get
            If Me.DiaSemana Is Nothing Then
                Return False
            End If
            ' DiaSemana is a bitmask with Monday as 1, each following day doubling, up to Sunday
            ' as 64, and an unset mask reads as no day. With DiaSemana 21 (1 + 4 + 16), Segunda,
            ' Quarta and Sexta are True and the rest False.
            Return (CLng(Me.DiaSemana) And 1) > 0
        End Get
    End Property

    Public ReadOnly Property Terca As Boolean
        Get
            If Me.DiaSemana Is Nothing Then
                Return False
            End If
            Return (CLng(Me.DiaSemana) And 2) > 0
        End Get
    End Property

    Public ReadOnly Property Quarta As Boolean
        Get
            If Me.DiaSemana Is Nothing Then
                Return False
            End If
            Return (CLng(Me.DiaSemana) And 4) > 0
        End Get
    End Property

    Public ReadOnly Property Quinta As Boolean
        Get
            If Me.DiaSemana Is Nothing Then
                Return False
            End If
            Return (CLng(Me.DiaSemana) And 8) > 0
        End Get
    End Property

    Public ReadOnly Property Sexta As Boolean
        Get
            If Me.DiaSemana Is Nothing Then
                Return False
            End If
            Return (CLng(Me.DiaSemana) And 16) > 0
        End Get
    End Property

    Public ReadOnly Property Sabado As Boolean
        Get
            If Me.DiaSemana Is Nothing Then
                Return False
            End If
            Return (CLng(Me.DiaSemana) And 32) > 0
        End Get
    End Property

    Public ReadOnly Property Domingo As Boolean
        Get
            If Me.DiaSemana Is Nothing Then
                Return False
            End If
            ' Sunday is the highest bit any day property reads, so bits above 64 have no effect on
            ' these flags.
            Return (CLng(Me.DiaSemana) And 64) > 0
        End Get
    End Property

    Property LotacaoCodBase() As Nullable(Of Integer)
        Get
            Return _LotacaoCodBase
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _LotacaoCodBase = Value
        End Set
    End Property

    Property LotacaoCodCentral() As Nullable(Of Integer)
        Get
            Return _LotacaoCodCentral
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _LotacaoCodCentral = Value
        End Set
    End Property

    Property LotacaoCodEquipe() As Nullable(Of Integer)
        Get
            Return _LotacaoCodEquipe
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _LotacaoCodEquipe = Value
        End Set
    End Property

    Property LotacaoCodHosp() As Nullable(Of Integer)
        Get
            Return _LotacaoCodHosp
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _LotacaoCodHosp = Value
        End Set
    End Property

    Property LotacaoCodTurnosHorarios() As Nullable(Of Integer)
        Get
            Return _LotacaoCodTurnosHorarios
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _LotacaoCodTurnosHorarios = Value
        End Set
    End Property

    Property Peso() As Nullable(Of Integer)
        Get
            Return _Peso
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _Peso = Value
        End Set
    End Property

    Property TipoLotacao() As Nullable(Of Integer)
        Get
            Return _TipoLotacao
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _TipoLotacao = Value
        End Set
    End Property

    Property Tstamp() As Nullable(Of Integer)
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _Tstamp = Value
        End Set
    End Property


#End Region

#Region " Membros da Classe "

    ' Criação das variaveis
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    ''' <summary>
    ''' The foreign key that Pessoa compares with the cached _refCodPessoa to decide whether to
    ''' reload.
    ''' </summary>
    Protected Friend _CodPessoa As Nullable(Of Integer)
    ''' <summary>
    ''' Cache owned by the Pessoa getter; setting it to Nothing forces a rebuild on the next access.
    ''' </summary>
    Protected Friend _refCodPessoa As BOPessoa
    Protected Friend _CodTpp As Nullable(Of Integer)
    Protected Friend _CodTurno As Nullable(Of Integer)
    ''' <summary>
    ''' Cache owned by the Turno getter, compared with _CodTurno on each access.
    ''' </summary>
    Protected Friend _refCodTurno As BOTurno
    Protected Friend _ComDescanso As Nullable(Of Boolean)
    Protected Friend _DiaSemana As Nullable(Of Integer)
    Protected Friend _LotacaoCodBase As Nullable(Of Integer)
    Protected Friend _LotacaoCodCentral As Nullable(Of Integer)
    Protected Friend _LotacaoCodEquipe As Nullable(Of Integer)
    Protected Friend _LotacaoCodHosp As Nullable(Of Integer)
    Protected Friend _LotacaoCodTurnosHorarios As Nullable(Of Integer)
    Protected Friend _Peso As Nullable(Of Integer)
    Protected Friend _TipoLotacao As Nullable(Of Integer)
    ''' <summary>
    ''' Remove requires this together with _CodTpp.
    ''' </summary>
    Protected Friend _Tstamp As Nullable(Of Integer)
    ''' <summary>
    ''' Backing fields for TempoDescanso and Duracao, whose getters need a value to be set.
    ''' </summary>
    Protected Friend _TempoDescanso As Integer?
    Protected Friend _Duracao As Integer?

    ' Verifica se a preferência e compatível com a escala do turno, no devido dia da semana
    Public Function EscalaEstaNoDiaCorreto(theEscala As EVTADOR.BOEscala) As Boolean

        Dim retorno As Boolean = False
        ' Only the start day of theEscala matters, and its Turno.CodTurno and HorarioInicio must
        ' have values. The day flags come from the preference stored under the escala's shift code
        ' in Pessoa.PreferenciasEscalaPorIndice, not from this object's DiaSemana, and each use of
        ' Pessoa runs the caching getter. AndAlso keeps the indexer from running when the key is
        ' missing. For example, an escala starting on a Wednesday whose stored preference has
        ' DiaSemana 5 (1 + 4) gives Quarta True, so the result is True.
        If Pessoa.PreferenciasEscalaPorIndice.ContainsKey(theEscala.Turno.CodTurno.Value) AndAlso Pessoa.PreferenciasEscalaPorIndice(theEscala.Turno.CodTurno.Value).Segunda And theEscala.HorarioInicio.Value.DayOfWeek = DayOfWeek.Monday Then
            retorno = True
        End If
        If Pessoa.PreferenciasEscalaPorIndice.ContainsKey(theEscala.Turno.CodTurno.Value) AndAlso Pessoa.PreferenciasEscalaPorIndice(theEscala.Turno.CodTurno.Value).Terca And theEscala.HorarioInicio.Value.DayOfWeek = DayOfWeek.Tuesday Then
            retorno = True
        End If
        If Pessoa.PreferenciasEscalaPorIndice.ContainsKey(theEscala.Turno.CodTurno.Value) AndAlso Pessoa.PreferenciasEscalaPorIndice(theEscala.Turno.CodTurno.Value).Quarta And theEscala.HorarioInicio.Value.DayOfWeek = DayOfWeek.Wednesday Then
            retorno = True
        End If
        If Pessoa.PreferenciasEscalaPorIndice.ContainsKey(theEscala.Turno.CodTurno.Value) AndAlso Pessoa.PreferenciasEscalaPorIndice(theEscala.Turno.CodTurno.Value).Quinta And theEscala.HorarioInicio.Value.DayOfWeek = DayOfWeek.Thursday Then
            retorno = True
        End If
        If Pessoa.PreferenciasEscalaPorIndice.ContainsKey(theEscala.Turno.CodTurno.Value) AndAlso Pessoa.PreferenciasEscalaPorIndice(theEscala.Turno.CodTurno.Value).Sexta And theEscala.HorarioInicio.Value.DayOfWeek = DayOfWeek.Friday Then
            retorno = True
        End If
        If Pessoa.PreferenciasEscalaPorIndice.ContainsKey(theEscala.Turno.CodTurno.Value) AndAlso Pessoa.PreferenciasEscalaPorIndice(theEscala.Turno.CodTurno.Value).Sabado And theEscala.HorarioInicio.Value.DayOfWeek = DayOfWeek.Saturday Then
            retorno = True
        End If
        If Pessoa.PreferenciasEscalaPorIndice.ContainsKey(theEscala.Turno.CodTurno.Value) AndAlso Pessoa.PreferenciasEscalaPorIndice(theEscala.Turno.CodTurno.Value).Domingo And theEscala.HorarioInicio.Value.DayOfWeek = DayOfWeek.Sunday Then
            retorno = True
        End If

        ' False when the shift code has no stored preference or the start day's flag is clear.
        Return retorno
    End Function

    ' Zera privates variaveis
    Protected Sub ZeraObjeto()
        ' The cached references are cleared along with their keys, while _DefaultDB,
        ' _TempoDescanso and _Duracao are left unchanged.
        _CodPessoa = Nothing
        _refCodPessoa = Nothing
        _CodTpp = Nothing
        _CodTurno = Nothing
        _refCodTurno = Nothing
        _ComDescanso = Nothing
        _DiaSemana = Nothing
        _LotacaoCodBase = Nothing
        _LotacaoCodCentral = Nothing
        _LotacaoCodEquipe = Nothing
        _LotacaoCodHosp = Nothing
        _LotacaoCodTurnosHorarios = Nothing
        _Peso = Nothing
        _TipoLotacao = Nothing
        _Tstamp = Nothing
    End Sub

#End Region

#Region " Métodos "

    Function Carrega(ByVal CodTpp As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim Resultado As Boolean = DBTurnoPreferenciaProfissional.Carrega(Me, CodTpp, Trans)
        ' The references are dropped after the load so Pessoa and Turno rebuild from the newly
        ' loaded keys, even when a cached object already has the same key as the new record.
        _refCodPessoa = Nothing
        _refCodTurno = Nothing
        Return Resultado
    End Function

    Function CarregaAK1(ByVal CodPessoa As Nullable(Of Integer), ByVal CodTurno As Nullable(Of Integer), Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Boolean
        ' The chosen database is stored before the lookup, so later Pessoa and Turno loads use it
        ' too. Unlike Carrega, this keeps the cached references, which are replaced only when
        ' their keys differ.
        _DefaultDB = UseDB
        Return DBTurnoPreferenciaProfissional.CarregaAK1(Me, CodPessoa, CodTurno, Trans)
    End Function

    Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroTurnoPreferenciaProfissional, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        ' Goes through the Excecao variant with Nothing as the exception list.
        DBTurnoPreferenciaProfissional.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
    End Sub

    Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroTurnoPreferenciaProfissional, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        DBTurnoPreferenciaProfissional.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, UseDB)
    End Sub


    Shared Function CarregaArray(ByVal Filtro As FiltroTurnoPreferenciaProfissional, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOTurnoPreferenciaProfissional()
        Return DBTurnoPreferenciaProfissional.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' Campos obrigatórios é feita se a propriedade _PermiteNulo for FALSE e 
        ' se Não foi feito a definição manual do tipo RANGETYPE.NOTNULL 
        ' Nullable Variable Integer
        If Not _CodPessoa.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmTurnosPreferenciasProfissionaisColCOD_PESSOA")))
        End If

        ' Nullable Variable Integer
        If Not _CodTurno.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmTurnosPreferenciasProfissionaisColCOD_TURNO")))
        End If

        ' Nullable Variable Integer
        If Not _Peso.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmTurnosPreferenciasProfissionaisColPESO")))
        End If


        DBTurnoPreferenciaProfissional.Salva(Me, Trans)
    End Sub

    ' Deleta um objeto do DB
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Testa se o registro foi salvo anteriormente
        If Not _CodTpp.HasValue Then
            ' Both the key and the timestamp must be set, and each failing check gives the same
            ' not-yet-saved message, built from the lowercased singular table name.
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabTURNOS_PREFERENCIA_PROFISSIONAISSingular").ToLower))
        End If


        ' Testa se o registro foi salvo anteriormente
        If Not _Tstamp.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabTURNOS_PREFERENCIA_PROFISSIONAISSingular").ToLower))
        End If

        DBTurnoPreferenciaProfissional.Remove(Me, Trans)
    End Sub

#End Region


End Class
