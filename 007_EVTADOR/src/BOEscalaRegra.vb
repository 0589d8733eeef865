' Business object for one scheduling rule, plus shared caches that link rules to people and to
' professional functions. Each instance holds the rule's columns, with length limits enforced in
' the property setters and required fields checked in Salva. Loading, saving and removal are
' handed to DBEscalaRegra. CarregaCacheRegras groups the rule assignments by person code and by
' function code into the shared dictionaries. RegrasAlocacaoPessoa merges both groups per rule
' code, and PopularRegras sorts the merged rules into allocation, restriction and calculation
' dictionaries keyed by weight. LimpaCacheRegras empties the caches, so the next person lookup
' reloads them.
Imports EVTADOR.DBEscalaRegra
Imports SAPHPBO.DBPessoa
Imports EVTADOR.BOPessoa
Imports TeldeRex


Public Class BOEscalaRegra
    ''' <summary>
    ''' Nothing in this class reads these Long constants; they are public so that other code can
    ''' refer to these rules by name.
    ''' </summary>
    Public Const TerHorasTotaisNoMêsDeNoMáximo As Long = 6           '6; "Total de HORAS TOTAIS no mês de, no máximo:"
    Public Const UsarBancoHorasNoMaximo As Long = 8                  '8; "Usar Banco de Horas, no máximo, de Horas a menor :"

    Public Const AlocaQualquerPlantao As Long = 12                   'Pode fazer Plantões | Array
    Public Const QuemPodeTreinar As Long = 29
    Public Const UsarBancoHorasPodeUtilizar As Long = 23 '23; "Usar todo o Banco de Horas - Pode Ultrapassar o Bloqueio")
    Public Const ParticipaTreinamento As Long = 28 '"Participa de treinamentos")
    Public Const PodeFazerSupervisãoBase As Long = 31

    ''' <summary>
    ''' Every new instance targets the production database until CurrentDB is set.
    ''' </summary>
    Protected friend _DefaultDB As eDatabases = eDatabases.Producao
    ''' <summary>
    ''' Protected Friend backing fields can be written directly from inside the assembly, which
    ''' skips the length checks in the property setters.
    ''' </summary>
    Protected friend _Acao As String
    Protected friend _Ativo As Nullable(Of Boolean)
    Protected friend _Classe As String
    Protected friend _CodEscalasRegras As Nullable(Of Integer)
    Protected friend _Descricao As String
    Protected friend _DescricaoAcao As String
    Protected friend _InvertePeso As Nullable(Of Boolean)
    Protected friend _Modulo As String
    Protected friend _Operador As String
    Protected friend _Parametro As String
    Protected friend _Requerido As Nullable(Of Boolean)
    Protected friend _TipoDeDados As String
    Protected friend _TipoDeRegra As String
    Protected friend _TipoRelacionamento As String
    Protected friend _Unidadevalor As String

    ''' <summary>
    ''' Finished caches map a person code or a function code to its rule assignments. They stay
    ''' Nothing until CarregaCacheRegras or LimpaCacheRegras runs.
    ''' </summary>
    Public Shared theCacheRegrasPessoa As Generic.Dictionary(Of Integer, BOEscalaRegraEntidade())
    Public Shared theCacheRegrasFuncao As Generic.Dictionary(Of Integer, BOEscalaRegraEntidade())
    ''' <summary>
    ''' Staging lists used while the caches are built; they are kept after the build.
    ''' </summary>
    Public Shared theCacheRegrasPessoaTemp As Generic.Dictionary(Of Integer, ArrayList)
    Public Shared theCacheRegrasFuncaoTemp As Generic.Dictionary(Of Integer, ArrayList)

    ''' <summary>
    ''' Shared loader that passes the filter, the record limit and the transaction straight to the
    ''' data layer.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroEscalaRegra, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOEscalaRegra()
        Return DBEscalaRegra.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property


    Public Property Acao As String
        Get
            Return Me._Acao
        End Get
        Set(ByVal value As String)
            ' Every string setter reads value.Length before storing, so assigning Nothing raises a
            ' NullReferenceException. An over-long value raises a localized ApplicationException
            ' that names the column, its limit and the rejected text.
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEscalasRegrasColACAO"), "100", value))
            End If

            Me._Acao = value
        End Set
    End Property
    Public Property Ativo As Boolean?
        Get
            Return Me._Ativo
        End Get
        Set(ByVal value As Boolean?)
            Me._Ativo = value
        End Set
    End Property
    Public Property Classe As String
        Get
            Return Me._Classe
        End Get
        Set(ByVal value As String)
            If value.Length > 300 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEscalasRegrasColCLASSE"), "300", value))
            End If

            Me._Classe = value
        End Set
    End Property
    Public Property CodEscalasRegras As Integer?
        Get
            Return Me._CodEscalasRegras
        End Get
        Set(ByVal value As Integer?)
            Me._CodEscalasRegras = value
        End Set
    End Property
    Public Property Descricao As String
        Get
            Return Me._Descricao
        End Get
        Set(ByVal value As String)
            If value.Length > 1000 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEscalasRegrasColDESCRICAO"), "1000", value))
            End If

            Me._Descricao = value
        End Set
    End Property
    Public Property DescricaoAcao As String
        Get
            Return Me._DescricaoAcao
        End Get
        Set(ByVal value As String)
            If value.Length > 200 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEscalasRegrasColDESCRICAO_ACAO"), "200", value))
            End If

            Me._DescricaoAcao = value
        End Set
    End Property
    Public Property InvertePeso As Boolean?
        Get
            Return Me._InvertePeso
        End Get
        Set(ByVal value As Boolean?)
            Me._InvertePeso = value
        End Set
    End Property
    Public Property Modulo As String
        Get
            Return Me._Modulo
        End Get
        Set(ByVal value As String)
            If value.Length > 300 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEscalasRegrasColMODULO"), "300", value))
            End If

            Me._Modulo = value
        End Set
    End Property
    Public Property Operador As String
        Get
            Return Me._Operador
        End Get
        Set(ByVal value As String)
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEscalasRegrasColOPERADOR"), "100", value))
            End If

            Me._Operador = value
        End Set
    End Property
    Public Property Parametro As String
        Get
            Return Me._Parametro
        End Get
        Set(ByVal value As String)
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEscalasRegrasColPARAMETRO"), "100", value))
            End If

            Me._Parametro = value
        End Set
    End Property
    Public Property Requerido As Boolean?
        Get
            Return Me._Requerido
        End Get
        Set(ByVal value As Boolean?)
            Me._Requerido = value
        End Set
    End Property
    Public Property TipoDeDados As String
        Get
            Return Me._TipoDeDados
        End Get
        Set(ByVal value As String)
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEscalasRegrasColTIPO_DE_DADOS"), "100", value))
            End If

            Me._TipoDeDados = value
        End Set
    End Property
    Public Property TipoDeRegra As String
        Get
            Return Me._TipoDeRegra
        End Get
        Set(ByVal value As String)
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEscalasRegrasColTIPO_DE_REGRA"), "100", value))
            End If

            Me._TipoDeRegra = value
        End Set
    End Property
    Public Property TipoRelacionamento As String
        Get
            Return Me._TipoRelacionamento
        End Get
        Set(ByVal value As String)
            ' The limit here is a single character, so "AB" is rejected while "" or "A" is stored.
            If value.Length > 1 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEscalasRegrasColTIPO_RELACIONAMENTO"), "1", value))
            End If

            Me._TipoRelacionamento = value
        End Set
    End Property
    Public Property Unidadevalor As String
        Get
            Return Me._Unidadevalor
        End Get
        Set(ByVal value As String)
            If value.Length > 300 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEscalasRegrasColUNIDADEVALOR"), "300", value))
            End If

            Me._Unidadevalor = value
        End Set
    End Property

    ''' <summary>
    ''' Clears all fields to empty strings or no-value nullables. After this, Salva fails on its
    ''' first check (Acao) until the required fields are filled again.
    ''' </summary>
    Protected Sub ZeraObjeto()
        Me._Acao = String.Empty
        Me._Ativo = New Nullable(Of Boolean)
        Me._Classe = String.Empty
        Me._CodEscalasRegras = New Nullable(Of Integer)
        Me._Descricao = String.Empty
        Me._DescricaoAcao = String.Empty
        Me._InvertePeso = New Nullable(Of Boolean)
        Me._Modulo = String.Empty
        Me._Operador = String.Empty
        Me._Parametro = String.Empty
        Me._Requerido = New Nullable(Of Boolean)
        Me._TipoDeDados = String.Empty
        Me._TipoDeRegra = String.Empty
        Me._TipoRelacionamento = String.Empty
        Me._Unidadevalor = String.Empty
    End Sub


    ''' <summary>
    ''' Replaces the caches with empty dictionaries instead of Nothing. CacheRegrasPessoas treats
    ''' Count = 0 as unloaded, so it reloads on its next call.
    ''' </summary>
    Public Shared Sub LimpaCacheRegras()
        theCacheRegrasPessoaTemp = New Generic.Dictionary(Of Integer, ArrayList)
        theCacheRegrasFuncaoTemp = New Generic.Dictionary(Of Integer, ArrayList)
        theCacheRegrasPessoa = New Generic.Dictionary(Of Integer, BOEscalaRegraEntidade())
        theCacheRegrasFuncao = New Generic.Dictionary(Of Integer, BOEscalaRegraEntidade())
    End Sub

    ''' <summary>
    ''' Rebuilds all four caches from scratch with fresh, unset filters, in two passes per source.
    ''' First, each assignment with a non-null key is appended to an ArrayList for that key. Then
    ''' each list becomes a typed array. Assignments whose key is Nothing are left out of both
    ''' caches.
    ''' </summary>
    Private Shared Sub CarregaCacheRegras()
        Dim filtroRegrasPessoa As New FiltroEscalaRegraEntidade

        Dim RegrasFuncao As BOEscalaRegraEntidade()
        Dim RegrasPessoa As BOEscalaRegraEntidade()
        Dim filtroRegrasFuncao As New FiltroEscalaRegraEntidade

        theCacheRegrasPessoaTemp = New Generic.Dictionary(Of Integer, ArrayList)
        theCacheRegrasFuncaoTemp = New Generic.Dictionary(Of Integer, ArrayList)
        theCacheRegrasPessoa = New Generic.Dictionary(Of Integer, BOEscalaRegraEntidade())
        theCacheRegrasFuncao = New Generic.Dictionary(Of Integer, BOEscalaRegraEntidade())

        RegrasPessoa = BOEscalaRegraEntidade.CarregaArray(filtroRegrasPessoa)

        Dim i As Integer
        ' LBound/UBound iteration: a zero-length result gives UBound -1, so the loop body never
        ' runs.
        For i = LBound(RegrasPessoa) To UBound(RegrasPessoa)
            If RegrasPessoa(i).CodPessoa IsNot Nothing Then
                ' The staging list for a key is created on its first occurrence. For example,
                ' rules at positions 0 and 3 both for person 5 end up in one list of two.
                If Not theCacheRegrasPessoaTemp.ContainsKey(RegrasPessoa(i).CodPessoa) Then
                    theCacheRegrasPessoaTemp.Add(RegrasPessoa(i).CodPessoa, New ArrayList)
                End If

                theCacheRegrasPessoaTemp(RegrasPessoa(i).CodPessoa).Add(RegrasPessoa(i))
            End If
        Next

        RegrasFuncao = BOEscalaRegraEntidade.CarregaArray(filtroRegrasFuncao)

        For i = LBound(RegrasFuncao) To UBound(RegrasFuncao)
            If RegrasFuncao(i).CodFp IsNot Nothing Then
                If Not theCacheRegrasFuncaoTemp.ContainsKey(RegrasFuncao(i).CodFp) Then
                    theCacheRegrasFuncaoTemp.Add(RegrasFuncao(i).CodFp, New ArrayList)
                End If

                theCacheRegrasFuncaoTemp(RegrasFuncao(i).CodFp).Add(RegrasFuncao(i))
            End If
        Next

        ' This pass visits each assignment again, but ContainsKey means each key is turned into an
        ' array only once. In the example, position 0 stores the two-element array for person 5
        ' and position 3 is skipped.
        For i = LBound(RegrasPessoa) To UBound(RegrasPessoa)
            If RegrasPessoa(i).CodPessoa IsNot Nothing Then
                If Not theCacheRegrasPessoa.ContainsKey(RegrasPessoa(i).CodPessoa) Then
                    ' ArrayList.ToArray with the element type builds an array typed as
                    ' BOEscalaRegraEntidade, which the CType then casts.
                    theCacheRegrasPessoa.Add(RegrasPessoa(i).CodPessoa, CType(theCacheRegrasPessoaTemp(RegrasPessoa(i).CodPessoa).ToArray(GetType(BOEscalaRegraEntidade)), BOEscalaRegraEntidade()))
                End If
            End If
        Next

        For i = LBound(RegrasFuncao) To UBound(RegrasFuncao)
            If RegrasFuncao(i).CodFp IsNot Nothing Then
                If Not theCacheRegrasFuncao.ContainsKey(RegrasFuncao(i).CodFp) Then
                    theCacheRegrasFuncao.Add(RegrasFuncao(i).CodFp, CType(theCacheRegrasFuncaoTemp(RegrasFuncao(i).CodFp).ToArray(GetType(BOEscalaRegraEntidade)), BOEscalaRegraEntidade()))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the cached rule assignments for one person, or Nothing when the person has none. The
    ''' cache is reloaded when it is Nothing or empty.
    ''' </summary>
    Public Shared Function CacheRegrasPessoas(ByVal CodPessoa As Integer) As BOEscalaRegraEntidade()

        ' Or evaluates both sides, but the AndAlso on the right keeps the Count access from
        ' running against a Nothing dictionary.
        If theCacheRegrasPessoa Is Nothing Or (theCacheRegrasPessoa IsNot Nothing AndAlso theCacheRegrasPessoa.Count = 0) Then CarregaCacheRegras()

        If theCacheRegrasPessoa.ContainsKey(CodPessoa) Then Return theCacheRegrasPessoa(CodPessoa) Else Return Nothing

    End Function


    ''' <summary>
    ''' Calls CarregaCacheRegras on every call, so both the person cache and the function cache are
    ''' rebuilt from the data layer before each function lookup.
    ''' </summary>
    Public Shared Function CacheRegrasFuncoes(ByVal CodFp As Integer) As BOEscalaRegraEntidade()

        CarregaCacheRegras()
        If theCacheRegrasFuncao.ContainsKey(CodFp) Then Return theCacheRegrasFuncao(CodFp) Else Return Nothing

    End Function


    ''' <summary>
    ''' Merges function-level and person-level assignments into one entry per rule code. The
    ''' SortedDictionary keeps the result ordered by rule code. For example, function rules 3 and 7
    ''' plus person rules 7 and 9 give entries 3 (function only), 7 (both) and 9 (person only).
    ''' </summary>
    Private Shared Function RegrasAlocacaoPessoa(ByVal thePessoa As BOPessoa) As clsRegraParaProcessamento()

        Try
            Dim i As Integer

            Dim Retorno As New Generic.SortedDictionary(Of Integer, clsRegraParaProcessamento)

            ' Only a Nothing cache triggers a load here. The function lookup on the next line
            ' reloads anyway.
            If theCacheRegrasPessoa Is Nothing Then CarregaCacheRegras()

            Dim rFunc() As BOEscalaRegraEntidade = BOEscalaRegra.CacheRegrasFuncoes(thePessoa.CodFP)
            If rFunc IsNot Nothing Then
                For i = 0 To rFunc.Length - 1
                    If Not Retorno.ContainsKey(rFunc(i).CodEscalasRegras) Then
                        ' A new entry is built from the first assignment seen for that code.
                        ' Function assignments are visited first, so for a shared code their
                        ' EscalaRegra is the one wrapped.
                        Dim rtmp As New clsRegraParaProcessamento(rFunc(i).EscalaRegra)
                        Retorno.Add(rFunc(i).CodEscalasRegras, rtmp)
                    End If
                    ' The flag is reset on the cached assignment object itself, so every later
                    ' reader of that cache entry sees False.
                    rFunc(i).AfastamentosProcessados = False
                    ' If one source lists the same rule code twice, the later assignment replaces
                    ' the earlier one in RegraFuncao (or RegraPessoa below).
                    Retorno(rFunc(i).CodEscalasRegras).RegraFuncao = rFunc(i)
                Next
            End If

            Dim r() As BOEscalaRegraEntidade = BOEscalaRegra.CacheRegrasPessoas(thePessoa.CodPessoa)
            If r IsNot Nothing Then
                For i = 0 To r.Length - 1
                    If Not Retorno.ContainsKey(r(i).CodEscalasRegras) Then
                        Dim rtmp As New clsRegraParaProcessamento(r(i).EscalaRegra)
                        Retorno.Add(r(i).CodEscalasRegras, rtmp)
                    End If
                    Retorno(r(i).CodEscalasRegras).RegraPessoa = r(i)
                Next
            End If

            ' Declaring with upper bound Count - 1 gives a zero-length array when no rules were
            ' found, so callers get an empty array rather than Nothing.
            Dim arrRetorno(Retorno.Count - 1) As clsRegraParaProcessamento
            Retorno.Values.CopyTo(arrRetorno, 0)
            Return arrRetorno
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Fills the caller's dictionaries for one person. theRegrasSorted receives the merged rules
    ''' keyed by RegraID. Each category dictionary receives the person or function assignments whose
    ''' rule type matches, keyed by weight. Passing Nothing for a category dictionary skips that
    ''' category.
    ''' </summary>
    Public Shared Sub PopularRegras(ByRef thePessoa As BOPessoa,
                                    ByRef theRegrasSorted As Generic.SortedDictionary(Of Integer, clsRegraParaProcessamento),
                                    ByRef RegrasAlocacao As Generic.SortedDictionary(Of Integer, BOEscalaRegraEntidade),
                                    ByRef RegrasRestricao As Generic.SortedDictionary(Of Integer, BOEscalaRegraEntidade),
                                    ByRef RegrasCalculo As Generic.SortedDictionary(Of Integer, BOEscalaRegraEntidade))


        Try
            Dim Filtro As New FiltroFuncaoProfissional
            Dim arr() As clsRegraParaProcessamento = BOEscalaRegra.RegrasAlocacaoPessoa(thePessoa)
            Dim i As Integer
            Dim SortedDictonaryTodas As New System.Collections.Generic.SortedDictionary(Of Integer, BOEscalaRegraEntidade)
            For i = 0 To arr.Length - 1
                ' Entries already in theRegrasSorted are kept and new RegraIDs are added. The loop
                ' below then classifies every entry present, including those left by earlier
                ' calls.
                If Not theRegrasSorted.ContainsKey(arr(i).RegraID) Then
                    theRegrasSorted.Add(arr(i).RegraID, arr(i))
                End If
            Next
            ' Rule types are matched by exact accented strings; any other TipoDeRegra value is
            ' placed in none of the three dictionaries.
            For Each r As Generic.KeyValuePair(Of Integer, clsRegraParaProcessamento) In theRegrasSorted
                If RegrasAlocacao IsNot Nothing AndAlso r.Value.Regra.TipoDeRegra = "Alocação" Then
                    If r.Value.RegraPessoa IsNot Nothing Then
                        ' Person assignments are keyed by their own Peso, and function assignments
                        ' by Peso + 1000. So a person rule with weight 5 (key 5) sorts before a
                        ' function rule with weight 5 (key 1005), as long as weights stay below
                        ' 1000.
                        RegrasAlocacao.Add(r.Value.RegraPessoa.Peso, r.Value.RegraPessoa)
                    End If
                    If r.Value.RegraFuncao IsNot Nothing Then
                        ' SortedDictionary.Add throws ArgumentException on a duplicate key. For
                        ' example, two allocation assignments for this person with the same Peso,
                        ' or a person Peso of 1005 beside a function Peso of 5, would stop the
                        ' call.
                        RegrasAlocacao.Add(r.Value.RegraFuncao.Peso + 1000, r.Value.RegraFuncao)
                    End If
                End If

                If RegrasRestricao IsNot Nothing AndAlso r.Value.Regra.TipoDeRegra = "Restrição" Then
                    If r.Value.RegraPessoa IsNot Nothing Then RegrasRestricao.Add(r.Value.RegraPessoa.Peso, r.Value.RegraPessoa)
                    If r.Value.RegraFuncao IsNot Nothing Then
                        RegrasRestricao.Add(r.Value.RegraFuncao.Peso + 1000, r.Value.RegraFuncao)
                    End If
                End If

                If RegrasCalculo IsNot Nothing AndAlso r.Value.Regra.TipoDeRegra = "Cálculo" Then
                    If r.Value.RegraPessoa IsNot Nothing Then RegrasCalculo.Add(r.Value.RegraPessoa.Peso, r.Value.RegraPessoa)
                    If r.Value.RegraFuncao IsNot Nothing Then RegrasCalculo.Add(r.Value.RegraFuncao.Peso + 1000, r.Value.RegraFuncao)
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Fills this instance from the data layer for the given code; the Boolean result is returned
    ''' unchanged from DBEscalaRegra.Carrega.
    ''' </summary>
    Public Function Carrega(ByVal CodEscalasRegras As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBEscalaRegra.Carrega(Me, CodEscalasRegras, Trans)
    End Function


    ''' <summary>
    ''' Checks the required fields in a fixed order and throws at the first one missing, so only one
    ''' missing field is reported per call. CodEscalasRegras, Parametro and TipoRelacionamento are
    ''' not checked.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' In Visual Basic, the = comparison treats a Nothing string as equal to String.Empty, so
        ' an unset field is rejected the same way as an empty one.
        If Me._Acao = String.Empty Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasRegrasColACAO")))
        End If
        If Not Me._Ativo.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasRegrasColATIVO")))
        End If
        If Me._Classe = String.Empty Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasRegrasColCLASSE")))
        End If
        If Me._Descricao = String.Empty Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasRegrasColDESCRICAO")))
        End If
        If Me._DescricaoAcao = String.Empty Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasRegrasColDESCRICAO_ACAO")))
        End If
        If Not Me._InvertePeso.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasRegrasColINVERTE_PESO")))
        End If
        If Me._Modulo = String.Empty Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasRegrasColMODULO")))
        End If
        If Me._Operador = String.Empty Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasRegrasColOPERADOR")))
        End If
        If Not Me._Requerido.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasRegrasColREQUERIDO")))
        End If
        If Me._TipoDeDados = String.Empty Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasRegrasColTIPO_DE_DADOS")))
        End If
        If Me._TipoDeRegra = String.Empty Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasRegrasColTIPO_DE_REGRA")))
        End If
        If Me._Unidadevalor = String.Empty Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasRegrasColUNIDADEVALOR")))
        End If

        DBEscalaRegra.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' Removal needs a stored code; an instance that has never had CodEscalasRegras set throws
    ''' before reaching the data layer.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Not Me._CodEscalasRegras.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabESCALAS_REGRASSingular").ToLower))
        End If

        DBEscalaRegra.Remove(Me, Trans)
    End Sub


End Class
