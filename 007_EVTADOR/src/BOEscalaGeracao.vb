' Holds one schedule generation record for a month (AnoMes), together with in-memory lookup tables
' that schedule processing reads by integer code. The tables cover people, shifts, allocations and
' observations per escala, professional functions, hospitals, centrals, teams, bases, absences per
' person and calculation rules per person. Reading, saving, removing and searching records all go
' through DBEscalaGeracao. Building an instance makes it the shared LatestEscala and, while
' UsarCache is True, fills the tables at once through CarregarCache. Allocations and observations
' check CodEscalasGeracao, which is still Nothing inside the constructor, so they load on first
' access after the code is set. AdicionarEscala and AdicionarAlocacao add objects built in memory
' to the same tables.
Imports SAPHPBO
Imports SyleNia
Imports System.ComponentModel

Public Class BOEscalaGeracao

    '
    ' Declarações das variáveis internas
    '
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    ''' <summary>
    ''' Month of the generation; MesAnterior, ExisteAtual and DataInicialPessoa read it, and
    ''' MesAnterior throws when it is Nothing.
    ''' </summary>
    Protected Friend _AnoMes As Date?
    ''' <summary>
    ''' While Nothing, Remove throws and the generation-scoped caches (escalas, allocations,
    ''' observations) neither load nor return anything.
    ''' </summary>
    Protected Friend _CodEscalasGeracao As Integer?
    Protected Friend _CodStatusGeracao As Integer?
    Protected Friend _CodUsuarioResponsavel As Integer?
    ''' <summary>
    ''' Resolved BOPessoa for _CodUsuarioResponsavel, rebuilt by the Pessoa property and cleared by
    ''' Carrega after each load.
    ''' </summary>
    Protected Friend _refCodUsuarioResponsavel As BOPessoa
    Protected Friend _DataCriacao As Date?
    Protected Friend _Descricao As String
    ''' <summary>
    ''' Escalas keyed by their Chave string; AdicionarEscala also stores each one in theCacheEscalas
    ''' under CodEscalas, so both views hold the same objects.
    ''' </summary>
    Protected Friend _Escalas As New SortedDictionary(Of String, BOEscala)
    ''' <summary>
    ''' Field initializers run before the body of New, so the constructor sees True; when it is
    ''' False, the Cache* properties that check it return Nothing.
    ''' </summary>
    Protected UsarCache As Boolean = True
    Private theCacheEscalas As SortedDictionary(Of Integer, BOEscala)
    ''' <summary>
    ''' Absences grouped by CodPessoa, then keyed by CodAfastamento inside each group.
    ''' </summary>
    Private theCacheAfastamentos As SortedDictionary(Of Integer, SortedDictionary(Of Integer, BOAfastamento))
    Private theCachePessoas As SortedDictionary(Of Integer, BOPessoa)
    Private theCacheTurnos As SortedDictionary(Of Integer, BOTurno)
    ''' <summary>
    ''' Allocations grouped by CodEscalas, then keyed by CodPessoa, so a person appears at most once
    ''' per escala.
    ''' </summary>
    Private theCacheAlocacoes As SortedDictionary(Of Integer, SortedDictionary(Of Integer, BOEscalaAlocacao))
    ''' <summary>
    ''' Observations grouped by CodEscala, then keyed by CodEscalasObservacoes.
    ''' </summary>
    Private theCacheObservacoes As SortedDictionary(Of Integer, SortedDictionary(Of Integer, BOEscalaObservacao))
    Private theCacheFuncaoProfissional As SortedDictionary(Of Integer, BOFuncaoProfissional)
    ''' <summary>
    ''' Calculation rules per CodPessoa, filled one person at a time by CacheRegrasCalculo.
    ''' </summary>
    Private theCacheRegras As SortedDictionary(Of Integer, SortedDictionary(Of Integer, BOEscalaRegraEntidade))
    Private theCacheBase As SortedDictionary(Of Integer, BOBase)
    Private theCacheEquipe As SortedDictionary(Of Integer, BOEquipe)
    Private theCacheCentral As SortedDictionary(Of Integer, BOCentral)
    Private theCacheHospital As SortedDictionary(Of Integer, BOHospital)

    Private theCachePessoa As SortedDictionary(Of Integer, BOEscalaRegraEntidade)
    Private theCacheFuncao As SortedDictionary(Of Integer, BOEscalaRegraEntidade)


    ''' <summary>
    ''' theCacheAlocacoes must already exist. When theCacheEscalas exists, it must hold the
    ''' allocation's escala, or the Item lookup throws KeyNotFoundException.
    ''' </summary>
    Sub AdicionarAlocacao(theEscalaAlocacao As BOEscalaAlocacao)

        If Not (theCacheAlocacoes.ContainsKey(theEscalaAlocacao.Escala.CodEscalas)) Then
            theCacheAlocacoes.Add(theEscalaAlocacao.Escala.CodEscalas, New SortedDictionary(Of Integer, BOEscalaAlocacao))
        End If

        ' Adding the same person twice to one escala throws ArgumentException from
        ' SortedDictionary.Add.
        theCacheAlocacoes(theEscalaAlocacao.Escala.CodEscalas).Add(theEscalaAlocacao.Pessoa.CodPessoa, theEscalaAlocacao)

        If theCacheEscalas IsNot Nothing Then
            theCacheEscalas.Item(theEscalaAlocacao.Escala.CodEscalas).Alocacoes.Add(theEscalaAlocacao.Pessoa.CodPessoa, theEscalaAlocacao)
        End If

    End Sub

    Dim theDatasIniciaisPessoas As SortedDictionary(Of Integer, Date)
    ''' <summary>
    ''' Copies the entries into a fresh dictionary, replacing any earlier import; later changes to
    ''' toImport do not reach this copy.
    ''' </summary>
    Sub ImportarDatasIniciais(toImport As SortedDictionary(Of Integer, Date))
        theDatasIniciaisPessoas = New SortedDictionary(Of Integer, Date)
        For Each itm As KeyValuePair(Of Integer, Date) In toImport
            theDatasIniciaisPessoas.Add(itm.Key, itm.Value)
        Next
    End Sub

    ''' <summary>
    ''' Default property, so gen(codPessoa) returns the person's start date. After an import, a code
    ''' absent from it throws KeyNotFoundException; without an import, every person gets AnoMes,
    ''' which must then have a value.
    ''' </summary>
    Default ReadOnly Property DataInicialPessoa(CodPessoa As Integer) As Date
        Get
            If theDatasIniciaisPessoas IsNot Nothing Then
                Return theDatasIniciaisPessoas(CodPessoa)
            Else
                Return AnoMes.Value
            End If
        End Get
    End Property


    ''' <summary>
    ''' Shared by all instances; every constructor overwrites it, so it refers to the most recently
    ''' built generation.
    ''' </summary>
    Protected Shared _theLatestEscala As BOEscalaGeracao = Nothing
    Public Shared ReadOnly Property LatestEscala As BOEscalaGeracao
        Get
            ' Building the instance already assigns it here through the constructor and loads its
            ' caches.
            If _theLatestEscala Is Nothing Then
                _theLatestEscala = New BOEscalaGeracao
            End If
            Return _theLatestEscala
        End Get
    End Property

    Public ReadOnly Property MesAnterior As Date
        Get
            If Me.AnoMes Is Nothing Then
                Throw New Exception("Erro, tem q definir primeiro a propriedade:AnoMes")
            End If
            ' Steps back one day and then to the first of that month. For AnoMes on the first of
            ' March, the day before is the last of February, giving the first of February. For
            ' AnoMes on the 15th, the day before is the 14th of the same month, giving the first
            ' of that same month.
            Dim retorno = Me.AnoMes.Value.AddDays(-1)
            ' Rebuilds the date from a yyyy-MM-dd string, dropping the day and any time part.
            retorno = Date.Parse(retorno.Year.ToString("0000") & "-" & retorno.Month.ToString("00") & "-" & "01")
            Return retorno
        End Get
    End Property

    Public ReadOnly Property ExisteAtual As Boolean
        Get
            ' Runs a database search through CarregaArray on every read, filtered by AnoMes alone.
            If BOEscalaGeracao.CarregaArray(New FiltroEscalaGeracao With {.AnoMes = Me.AnoMes}).Length = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property ExisteAnterior As Boolean
        Get
            ' Same search for the previous month; it throws through MesAnterior when AnoMes is
            ' Nothing.
            If BOEscalaGeracao.CarregaArray(New FiltroEscalaGeracao With {.AnoMes = Me.MesAnterior}).Length = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' The key parameter is untyped and converted with CInt, so the string "12" and the Double 12.4
    ''' both look up person 12.
    ''' </summary>
    ReadOnly Property CacheAfastamento(_CodPessoa) As SortedDictionary(Of Integer, BOAfastamento)
        Get
            If UsarCache = False Then
                Return Nothing
            End If
            If Me.CodEscalasGeracao Is Nothing Then
                Return Nothing
            End If
            If theCacheAfastamentos Is Nothing Then
                CarregaAfastamentos()
            End If
            If theCacheAfastamentos.ContainsKey(CInt(_CodPessoa)) = True Then
                Return theCacheAfastamentos(CInt(_CodPessoa))
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds each person's rule set once and returns the same dictionary afterwards. Unlike the
    ''' other Cache* properties, it ignores UsarCache and reads theCachePessoas directly, so the
    ''' person must already be in that cache or the lookup throws.
    ''' </summary>
    ReadOnly Property CacheRegrasCalculo(_CodPessoa) As SortedDictionary(Of Integer, BOEscalaRegraEntidade)
        Get
            ' temp, Pessoa and Funcao are only scratch arguments for PopularRegras and are
            ' discarded when the getter returns.
            Dim temp As New SortedDictionary(Of Integer, clsRegraParaProcessamento)
            Dim Pessoa As SortedDictionary(Of Integer, BOEscalaRegraEntidade)
            Pessoa = Nothing
            Dim Funcao As SortedDictionary(Of Integer, BOEscalaRegraEntidade)
            Funcao = Nothing
            If theCacheRegras Is Nothing Then
                theCacheRegras = New SortedDictionary(Of Integer, SortedDictionary(Of Integer, BOEscalaRegraEntidade))
            End If
            If theCacheRegras.ContainsKey(CInt(_CodPessoa)) = False Then
                ' The empty dictionary is registered before PopularRegras fills it, so if that
                ' call throws, later reads return the empty set for this person.
                theCacheRegras.Add(CInt(_CodPessoa), New SortedDictionary(Of Integer, BOEscalaRegraEntidade))
                '
                ' .Regras não aninha, pois significaria só regras que não 
                'pertencidas a entidades de uso (adm, folgas, etc...) 

                BOEscalaRegra.PopularRegras(
                Me.theCachePessoas(CInt(_CodPessoa)), temp, Pessoa, Funcao, theCacheRegras(CInt(_CodPessoa)))

            End If
            Return theCacheRegras(CInt(_CodPessoa))
        End Get
    End Property

    ReadOnly Property CacheEscala(_CodEscala) As BOEscala
        Get
            If UsarCache = False Then
                Return Nothing
            End If
            If Me.CodEscalasGeracao Is Nothing Then
                Return Nothing
            End If
            If theCacheEscalas Is Nothing Then
                ' Only the first read loads, with the filter's CodEscalas set to the requested
                ' code. Later codes absent from what that load returned give Nothing, since the
                ' cache is then no longer Nothing and is not reloaded here.
                CarregaEscalas(_CodEscala)
            End If
            If theCacheEscalas.ContainsKey(CInt(_CodEscala)) = True Then
                Return theCacheEscalas(CInt(_CodEscala))
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Hospitals, centrals, teams and bases are not tied to CodEscalasGeracao, so these lookups
    ''' work before the generation has a code.
    ''' </summary>
    ReadOnly Property CacheHospital(_CodHospital) As BOHospital
        Get
            If UsarCache = False Then
                Return Nothing
            End If
            If theCacheHospital Is Nothing Then
                CarregaHospital()
            End If
            If theCacheHospital.ContainsKey(CInt(_CodHospital)) = True Then
                Return theCacheHospital(CInt(_CodHospital))
            Else
                Return Nothing
            End If
        End Get
    End Property


    ReadOnly Property CacheCentral(_CodCentral) As BOCentral
        Get
            If UsarCache = False Then
                Return Nothing
            End If
            If theCacheCentral Is Nothing Then
                CarregaCentral()
            End If
            If theCacheCentral.ContainsKey(CInt(_CodCentral)) = True Then
                Return theCacheCentral(CInt(_CodCentral))
            Else
                Return Nothing
            End If
        End Get
    End Property


    ReadOnly Property CacheEquipe(_CodEquipe) As BOEquipe
        Get
            If UsarCache = False Then
                Return Nothing
            End If
            If theCacheEquipe Is Nothing Then
                CarregaEquipe()
            End If
            If theCacheEquipe.ContainsKey(CInt(_CodEquipe)) = True Then
                Return theCacheEquipe(CInt(_CodEquipe))
            Else
                Return Nothing
            End If
        End Get
    End Property


    ReadOnly Property CacheBase(_CodBase) As BOBase
        Get
            If UsarCache = False Then
                Return Nothing
            End If
            If theCacheBase Is Nothing Then
                CarregaBase()
            End If
            If theCacheBase.ContainsKey(CInt(_CodBase)) = True Then
                Return theCacheBase(CInt(_CodBase))
            Else
                Return Nothing
            End If
        End Get
    End Property


    ''' <summary>
    ''' Returns the whole dictionary directly; it is Nothing until CarregaFuncaoProfissional has run
    ''' and is not loaded on demand here.
    ''' </summary>
    ReadOnly Property FuncaoProfissional As SortedDictionary(Of Integer, BOFuncaoProfissional)
        Get
            Return theCacheFuncaoProfissional
        End Get
    End Property

    ReadOnly Property CacheFuncaoProfissional(_CodFP) As BOFuncaoProfissional
        Get
            If UsarCache = False Then
                Return Nothing
            End If
            If theCacheFuncaoProfissional Is Nothing Then
                CarregaFuncaoProfissional()
            End If
            If theCacheFuncaoProfissional.ContainsKey(CInt(_CodFP)) = True Then
                Return theCacheFuncaoProfissional(CInt(_CodFP))
            Else
                Return Nothing
            End If
        End Get
    End Property

    ReadOnly Property CacheAlocacoes(_CodEscala) As SortedDictionary(Of Integer, BOEscalaAlocacao)
        Get
            If UsarCache = False Then
                Return Nothing
            End If
            If Me.CodEscalasGeracao Is Nothing Then
                Return Nothing
            End If
            If theCacheAlocacoes Is Nothing Then
                ' If CodEscalasGeracao was unset during construction, this is still Nothing, so
                ' the first read after the code is assigned loads the allocations through
                ' DBEscalaGeracao.
                CarregaAlocacoes()
            End If
            If theCacheAlocacoes.ContainsKey(CInt(_CodEscala)) = True Then
                Return theCacheAlocacoes(CInt(_CodEscala))
            Else
                Return Nothing
            End If
        End Get
    End Property

    ReadOnly Property CacheObservacoes(Optional _CodEscala = Nothing) As SortedDictionary(Of Integer, BOEscalaObservacao)
        Get
            If UsarCache = False Then
                Return Nothing
            End If
            If Me.CodEscalasGeracao Is Nothing Then
                Return Nothing
            End If
            If theCacheObservacoes Is Nothing Then
                CarregaObservacoes()
            End If
            ' Called without an argument, CInt(Nothing) is 0, so the lookup is for escala code 0.
            If theCacheObservacoes.ContainsKey(CInt(_CodEscala)) = True Then
                Return theCacheObservacoes(CInt(_CodEscala))
            Else
                Return Nothing
            End If
        End Get
    End Property

    ReadOnly Property CachePessoas(_CodPessoa As Integer) As BOPessoa
        Get
            If UsarCache = False Then
                Return Nothing
            End If
            If theCachePessoas Is Nothing Then
                ' CarregaPessoas ignores the code and loads with a new, unset FiltroPessoa.
                CarregaPessoas(_CodPessoa)
            End If
            If theCachePessoas.ContainsKey(_CodPessoa) = True Then
                Return theCachePessoas(_CodPessoa)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ReadOnly Property CacheTurnos(_CodTurno As Integer) As BOTurno
        Get
            If UsarCache = False Then
                Return Nothing
            End If
            If theCacheTurnos Is Nothing Then
                CarregaTurnos()
            End If
            If theCacheTurnos.ContainsKey(_CodTurno) = True Then
                Return theCacheTurnos(_CodTurno)
            Else
                Return Nothing
            End If
        End Get
    End Property


    Public Shared Function CarregaArray(Filtro As FiltroEscalaGeracao,
                                        Optional nMaxReg As Integer = 0,
                       Optional Trans As Object = Nothing) As BOEscalaGeracao()
        ' Shared search delegated to DBEscalaGeracao; ExisteAtual and ExisteAnterior call it with
        ' a filter on AnoMes only.
        CarregaArray = DBEscalaGeracao.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    Overloads ReadOnly Property Escalas As SortedDictionary(Of String, BOEscala)
        Get

            Return _Escalas

        End Get
    End Property

    Sub AdicionarEscala(ByRef theEscala As BOEscala)
        If theCacheEscalas Is Nothing Then
            theCacheEscalas = New SortedDictionary(Of Integer, BOEscala)
        End If
        ' Both Adds throw ArgumentException on a duplicate key; a duplicate CodEscalas with a new
        ' Chave leaves the escala in Escalas but not in theCacheEscalas.
        _Escalas.Add(theEscala.Chave, theEscala)
        theCacheEscalas.Add(theEscala.CodEscalas, theEscala)
    End Sub


    '
    ' Declarações das propriedades
    '
    Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    Property AnoMes() As Date?
        Get
            Return _AnoMes
        End Get
        Set(value As Date?)
            _AnoMes = value
        End Set
    End Property

    Property CodEscalasGeracao() As Integer?
        Get
            Return _CodEscalasGeracao
        End Get
        Set(value As Integer?)
            _CodEscalasGeracao = value
        End Set
    End Property

    Property CodStatusGeracao() As Integer?
        Get
            Return _CodStatusGeracao
        End Get
        Set(value As Integer?)
            _CodStatusGeracao = value
        End Set
    End Property

    Property CodUsuarioResponsavel() As Integer?
        Get
            Return _CodUsuarioResponsavel
        End Get
        Set(value As Integer?)
            _CodUsuarioResponsavel = value
        End Set
    End Property

    ReadOnly Property Pessoa() As BOPessoa
        Get
            '
            ' Verifica se já foi instanciado algum objeto filho
            '
            Dim Alterar = False
            '
            ' Verifica se já foi instanciado algum objeto filho
            '
            If _CodUsuarioResponsavel IsNot Nothing Then
                ' A cache hit returns the shared cached instance. A miss, or caching turned off,
                ' sets the field to Nothing, so the code below builds a new BOPessoa and loads it
                ' with Carrega on each such read.
                _refCodUsuarioResponsavel = CachePessoas(_CodUsuarioResponsavel.Value)
                If _refCodUsuarioResponsavel IsNot Nothing Then
                    Return _refCodUsuarioResponsavel
                End If
            End If

            If _refCodUsuarioResponsavel Is Nothing Then
                _refCodUsuarioResponsavel = New BOPessoa
                _refCodUsuarioResponsavel.CurrentDB = Me._DefaultDB
                Alterar = True
            End If

            '
            ' Verifica se já foi instanciado alguma referência
            '
            If Not Alterar And _CodUsuarioResponsavel Is Nothing Then
                Alterar = True
            End If

            If Not Alterar And _refCodUsuarioResponsavel.CodPessoa Is Nothing Then
                Alterar = True
            End If

            If Not Alterar Then
                If _refCodUsuarioResponsavel.CodPessoa.Value <> _CodUsuarioResponsavel.Value Then
                    Alterar = True
                End If
            End If

            If Alterar Then
                ' With no responsible user, a fresh empty BOPessoa carrying the current database
                ' choice is returned.
                If (_CodUsuarioResponsavel Is Nothing) Then
                    _refCodUsuarioResponsavel = New BOPessoa
                    _refCodUsuarioResponsavel.CurrentDB = Me._DefaultDB
                Else
                    _refCodUsuarioResponsavel.CurrentDB = Me._DefaultDB
                    _refCodUsuarioResponsavel.Carrega(_CodUsuarioResponsavel.Value)
                End If
            End If

            '
            ' Finalmente... retorna o objeto referenciado
            '
            Return _refCodUsuarioResponsavel

        End Get
    End Property

    Property DataCriacao() As Date?
        Get
            Return _DataCriacao
        End Get
        Set(value As Date?)
            _DataCriacao = value
        End Set
    End Property

    Property Descricao() As String
        Get
            Return _Descricao
        End Get
        Set(value As String)

            '
            ' Verifica se o tamanho do texto é maior que o suportado pelo campo
            '
            If (value.Length > 1000) Then
                ' Texts up to 1000 characters are kept; longer ones raise a message built from
                ' keyed templates, with the rejected text as the third argument. A Nothing value
                ' fails at the Length check with NullReferenceException.
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmEscalasGeracoesColDESCRICAO"), "1000", value))
            End If

            _Descricao = value

        End Set
    End Property

    '
    ' Rotina de inicialização
    '
    Protected Sub ZeraObjeto()
        '
        ' Declaração das variaveis
        '
        _AnoMes = Nothing
        ' Resets only the record fields; _DefaultDB, the caches and _Escalas keep their contents.
        _CodEscalasGeracao = Nothing
        _CodStatusGeracao = Nothing
        _CodUsuarioResponsavel = Nothing
        _refCodUsuarioResponsavel = Nothing
        _DataCriacao = Nothing
        _Descricao = String.Empty

    End Sub

    '
    ' Declaração das rotinas da classe
    '
    Public Function Carrega(CodEscalasGeracao As Integer, Optional Trans As Object = Nothing) As Boolean

        ' DBEscalaGeracao fills this instance in place and supplies the Boolean result.
        Carrega = DBEscalaGeracao.Carrega(Me, CodEscalasGeracao, Trans)
        ' Clearing the reference makes the next Pessoa read resolve against the user code just
        ' loaded.
        _refCodUsuarioResponsavel = Nothing

    End Function

    Public Sub Salva(Optional Trans As Object = Nothing)
        ' The responsible user is the single field checked here; everything else is passed to
        ' DBEscalaGeracao.Salva as it is.
        If (_CodUsuarioResponsavel Is Nothing) Then
            '
            ' Campo obrigatório não foi preenchido pelo programador
            '
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmEscalasGeracoesColCOD_USUARIO_RESPONSAVEL")))

        End If

        DBEscalaGeracao.Salva(Me, Trans)

    End Sub

    Public Sub Remove(Optional Trans As Object = Nothing)
        '
        ' Verifica se a entidade não está nova
        '
        If (_CodEscalasGeracao Is Nothing) Then
            ' Removal needs the generation's code; without it, the keyed not-yet-saved message is
            ' raised and the database is not touched.
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), TeldeRex.ML.Valor("TabESCALAS_GERACAOSingular").ToLower))
        End If

        DBEscalaGeracao.Remove(Me, Trans)

    End Sub

    ''' <summary>
    ''' Rebuilds theCacheEscalas from DBEscala, passing this generation and the given code in the
    ''' filter; without CodEscalasGeracao, the cache is left as it was.
    ''' </summary>
    Protected Sub CarregaEscalas(Optional ByRef _CodEscala = Nothing)
        Dim Filtro As New FiltroEscala
        If Me.CodEscalasGeracao IsNot Nothing Then
            theCacheEscalas = New SortedDictionary(Of Integer, BOEscala)
            Filtro.CodEscalas = _CodEscala
            Dim objs = DBEscala.CarregaArray(Filtro, Me)
            ' For an empty result, UBound is -1, so nothing is added and the cache stays empty
            ' rather than Nothing.
            For cc = LBound(objs) To UBound(objs)
                theCacheEscalas.Add(objs(cc).CodEscalas, objs(cc))
            Next
        End If
    End Sub

    Protected Sub CarregaAlocacoes()
        If Me.CodEscalasGeracao IsNot Nothing Then
            theCacheAlocacoes = New SortedDictionary(Of Integer, SortedDictionary(Of Integer, BOEscalaAlocacao))
            Dim objs = DBEscalaGeracao.CarregaArrayCacheAlocacoes(Me)

            For cc = LBound(objs) To UBound(objs)
                ' Creates the inner dictionary on the first row seen for each CodEscalas, then
                ' keys rows by CodPessoa.
                If Not theCacheAlocacoes.ContainsKey(objs(cc).CodEscalas) Then
                    theCacheAlocacoes.Add(objs(cc).CodEscalas, New SortedDictionary(Of Integer, BOEscalaAlocacao))
                End If
                theCacheAlocacoes(objs(cc).CodEscalas).Add(objs(cc).CodPessoa, objs(cc))
            Next
        End If
    End Sub

    Protected Sub CarregaFuncaoProfissional()

        ' This loader and the hospital, central, team and base loaders rebuild their dictionary on
        ' every call, while the person, shift and absence loaders load only once.
        Dim oFiltro As New FiltroFuncaoProfissional
        theCacheFuncaoProfissional = New SortedDictionary(Of Integer, BOFuncaoProfissional)

        Dim objs = DBFuncaoProfissional.CarregaArray(oFiltro)
        For cc = LBound(objs) To UBound(objs)
            theCacheFuncaoProfissional.Add(objs(cc).CodFp, objs(cc))
        Next

    End Sub

    Protected Sub CarregaHospital()

        Dim oFiltro As New FiltroHospital
        theCacheHospital = New SortedDictionary(Of Integer, BOHospital)

        Dim objs = DBHospital.CarregaArray(oFiltro)
        For cc = LBound(objs) To UBound(objs)
            theCacheHospital.Add(objs(cc).CodHospital, objs(cc))
        Next

    End Sub

    Protected Sub CarregaCentral()

        Dim oFiltro As New FiltroCentral
        theCacheCentral = New SortedDictionary(Of Integer, BOCentral)

        Dim objs = DBCentral.CarregaArray(oFiltro)
        For cc = LBound(objs) To UBound(objs)
            theCacheCentral.Add(objs(cc).CodCentral, objs(cc))
        Next

    End Sub

    Protected Sub CarregaEquipe()

        Dim oFiltro As New FiltroEquipe
        theCacheEquipe = New SortedDictionary(Of Integer, BOEquipe)

        Dim objs = DBEquipe.CarregaArray(oFiltro)
        For cc = LBound(objs) To UBound(objs)
            theCacheEquipe.Add(objs(cc).CodEquipe, objs(cc))
        Next

    End Sub

    Protected Sub CarregaBase()

        Dim oFiltro As New FiltroBase
        theCacheBase = New SortedDictionary(Of Integer, BOBase)

        Dim objs = DBBase.CarregaArray(oFiltro)
        For cc = LBound(objs) To UBound(objs)
            theCacheBase.Add(objs(cc).CodBase, objs(cc))
        Next

    End Sub

    '
    ' Carrega os objetos filhos
    '
    Public Sub CarregaObservacoes(Optional _CodEscala = Nothing)
        Dim Filtro As New FiltroEscalaObservacao
        If Me.CodEscalasGeracao IsNot Nothing Then
            ' Each call replaces the whole observation cache with the rows returned for the given
            ' escala filter; the Cache property calls it with no escala.
            theCacheObservacoes = New SortedDictionary(Of Integer, SortedDictionary(Of Integer, BOEscalaObservacao))
            Filtro.CodEscala = _CodEscala
            Dim objs = DBEscalaGeracao.CarregaArrayCacheObservacoes(Me, Filtro)

            For cc = LBound(objs) To UBound(objs)
                If Not theCacheObservacoes.ContainsKey(objs(cc).CodEscala) Then
                    theCacheObservacoes.Add(objs(cc).CodEscala, New SortedDictionary(Of Integer, BOEscalaObservacao))
                End If
                theCacheObservacoes(objs(cc).CodEscala).Add(objs(cc).CodEscalasObservacoes, objs(cc))
            Next
        End If
    End Sub

    Protected Sub CarregaPessoas(Optional _CodPessoa As Integer = 0)

        Dim Filtro As New FiltroPessoa
        ' Guarded so people load once per instance; a second CarregarCache keeps the existing
        ' dictionary.
        If theCachePessoas Is Nothing Then
            theCachePessoas = New SortedDictionary(Of Integer, BOPessoa)
            Dim objs = BOPessoa.CarregaArray(Filtro)
            For cc = LBound(objs) To UBound(objs)
                theCachePessoas.Add(objs(cc).CodPessoa, objs(cc))
            Next
        End If

    End Sub


    Protected Sub CarregaTurnos()

        Dim Filtro As New FiltroTurno
        If theCacheTurnos Is Nothing Then
            theCacheTurnos = New SortedDictionary(Of Integer, BOTurno)
            Dim objs = BOTurno.CarregaArray(Filtro)
            For cc = LBound(objs) To UBound(objs)
                theCacheTurnos.Add(objs(cc).CodTurno, objs(cc))
            Next
        End If
    End Sub

    Protected Sub CarregaAfastamentos()

        Dim Filtro As New FiltroAfastamento
        If theCacheAfastamentos Is Nothing Then
            theCacheAfastamentos = New SortedDictionary(Of Integer, SortedDictionary(Of Integer, BOAfastamento))
            Dim objs = BOAfastamento.CarregaArray(Filtro)
            For cc = LBound(objs) To UBound(objs)
                ' Groups absences by person so CacheAfastamento can hand back a person's whole set
                ' keyed by CodAfastamento.
                If Not theCacheAfastamentos.ContainsKey(objs(cc).CodPessoa) Then
                    theCacheAfastamentos.Add(objs(cc).CodPessoa, New SortedDictionary(Of Integer, BOAfastamento))
                End If
                theCacheAfastamentos(objs(cc).CodPessoa).Add(objs(cc).CodAfastamento, objs(cc))
            Next
        End If

    End Sub

    Sub CarregaFilhos()

        ' Delegates directly to CarregarCache.
        CarregarCache()

    End Sub

    Sub CarregarCache()
        ' Allocations and observations do nothing while CodEscalasGeracao is Nothing, which is the
        ' case when called from New; escalas are not loaded here.
        CarregaPessoas()
        CarregaTurnos()
        CarregaAlocacoes()
        CarregaObservacoes()
        CarregaFuncaoProfissional()
        CarregaHospital()
        CarregaCentral()
        CarregaEquipe()
        CarregaBase()
        CarregaAfastamentos()

    End Sub

    '
    ' Rotina de inicialização forçada 
    '
    Sub New()
        ' Registered before the loads below, so LatestEscala already refers to this instance even
        ' if a loader throws.
        _theLatestEscala = Me

        ' True at this point because the field initializer has already run, so each new instance
        ' queries people, shifts, functions, hospitals, centrals, teams, bases and absences.
        If UsarCache Then
            CarregarCache()
        End If

    End Sub
End Class
