' Models one team parameter row whose value lives in one of several typed slots (bit, date,
' integer, string) chosen by TipoValor, and resolves effective values by layering team-specific
' rows over global rows that have no team code. CarregaArrayValoresEquipe and
' CarregaArrayValoresParametro both apply this layering: global rows go in first, then team rows
' replace them. Persistence goes through DBParametroEquipe. Salva validates the required fields
' and, for rows marked Unico, checks the value is not already used before saving. The Equipe
' property lazily loads the related team and reloads it whenever CodEquipe no longer matches the
' cached object.
Imports System.Text
Imports TeldeRex

Public Class BOParametroEquipe

    ''' <summary>
    ''' Every member has an explicit number, so reordering or inserting names leaves existing values
    ''' unchanged; the gaps between groups are part of the numbering.
    ''' </summary>
    Public Enum eParametrosEquipe
        SAPHMovelLocalizacaoEnviar = 1
        SAPHMovelLocalizacaoIntervaloEmMissao = 2
        SAPHMovelLocalizacaoIntervaloForaDeMissao = 3
        SAPHMovelTelefonesCentral = 4
        SAPHMovelVersaoAplicativo = 5
        SAPHMovelURLAplicativo = 6
        SAPHMovelURLAplicativoUsuario = 7
        SAPHMovelURLAplicativoSenha = 8
        SAPHMovelComunicacaoIntervaloEmMissao = 9
        SAPHMovelComunicacaoIntervaloForaDeMissao = 10
        SAPHMovelAvisoTempoSemComunicacao = 11
        SAPHMovelAlertaTempoSemComunicacao = 12
        SAPHMovelIntervaloServicoCargaMateriais = 13
        SAPHMovelOdometro = 14
        SAPHMovelACAbrirChamado = 15
        SAPHMovelACTipoSolicitante = 16
        SAPHMovelACQueixa = 17
        SAPHMovelACRegulacao = 18
        SAPHMovelACTipoSocorro = 19
        SAPHMovelACGravidade = 20
        SAPHMovelACAcionamento = 21
        DecisaoCentralNaoAciona = 22
        DecisaoEquipeNaoRemove = 23
        SAPHMovelOmitirRegulador = 24
        SAPHMovelVideoChamada = 25
        SAPHMovelVideoChamadaAutomatica = 26
        SAPHMovelVideoChamadaEncerramento = 27
        SAPHMovelInibirAlertasEmLigacao = 28
        SAPHMovelACCodCliente = 29
        SAPHMovelACEquipeNoLocal = 30
        SAPHMovelACMotivo = 31
        Multissocorro = 32
        MonitoramentoEventosMissaoRelevante = 33
        MoestraDecisaoEquipe = 34
        EquipeUtlizaoTimeOutRegulacao = 35

        CercaEventoDeslocando = 40
        CercaEventoNoLocal = 41
        CercaEventoRemovendo = 42
        CercaEventoNoDestino = 43
        CercaEventoRetornando = 44
        CercaEventoChegadaNaBase = 45

        SAPHMovelAtendimentoSemCentral = 50
        SAPHMovelAdicionarPaciente = 51
        SAPHMovelHospitaisDestino = 52
    End Enum

    Public Const MAX_CHARS As Integer = 1000

    ''' <summary>
    ''' Chosen database for instance operations; it is handed to the lazily loaded team and to the
    ''' duplicate-value queries in TestaValorUnico.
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

    Protected Friend _CodPe As Integer?

    Public Property CodPe() As Integer?
        Get
            Return _CodPe
        End Get
        Set(ByVal value As Integer?)
            _CodPe = value
        End Set
    End Property

    Protected Friend _Descricao As String

    Public Property Descricao() As String
        Get
            Return _Descricao
        End Get
        Set(ByVal value As String)
            ' The 500 limit and message apply only on assignment. A Nothing value raises a
            ' NullReferenceException from Length before anything is stored.
            If value.Length > 500 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmParametrosEquipesColDESCRICAO"), "500", value))
            _Descricao = value
        End Set
    End Property

    Protected Friend _CodEquipe As Integer?

    Public Property CodEquipe() As Integer?
        Get
            Return _CodEquipe
        End Get
        Set(ByVal value As Integer?)
            _CodEquipe = value
        End Set
    End Property

    Protected Friend _refCodEquipe As BOEquipe

    ''' <summary>
    ''' Decides whether to reload by comparing the cached team's code with CodEquipe. For example,
    ''' with a cached team 7 and CodEquipe changed to 9, the same object is reloaded with 9. With no
    ''' CodEquipe, it returns a fresh empty team that is not loaded from the database.
    ''' </summary>
    Public ReadOnly Property Equipe() As BOEquipe
        Get
            Dim TeraDeCarregar As Boolean = False
            If _refCodEquipe Is Nothing Then
                _refCodEquipe = New BOEquipe
                _refCodEquipe.CurrentDB = Me._DefaultDB
                TeraDeCarregar = True
            End If
            ' Once an object exists, a missing code on either side forces the reload path instead
            ' of the code comparison, which would fail on .Value.
            If Not TeraDeCarregar And Not Me._CodEquipe.HasValue Then TeraDeCarregar = True
            If Not TeraDeCarregar And Not _refCodEquipe.CodEquipe.HasValue Then TeraDeCarregar = True
            If Not TeraDeCarregar Then
                If _refCodEquipe.CodEquipe.Value <> Me._CodEquipe.Value Then TeraDeCarregar = True
            End If
            If TeraDeCarregar Then
                If Not _CodEquipe.HasValue Then
                    _refCodEquipe = New BOEquipe
                    _refCodEquipe.CurrentDB = Me._DefaultDB
                Else
                    _refCodEquipe.CurrentDB = Me._DefaultDB
                    _refCodEquipe.Carrega(Me._CodEquipe.Value)
                End If
            End If
            Return _refCodEquipe
        End Get
    End Property

    Protected Friend _LimiteChars As Integer?

    Public Property LimiteChars() As Integer?
        Get
            Return _LimiteChars
        End Get
        Set(ByVal value As Integer?)
            _LimiteChars = value
        End Set
    End Property

    Protected Friend _Nome As String

    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal value As String)
            ' Same length rule as Descricao, with a 50-character cap.
            If value.Length > 50 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmParametrosEquipesColNOME"), "50", value))
            _Nome = value
        End Set
    End Property

    Protected Friend _TipoParametro As Integer?

    Public Property TipoParametro() As Integer?
        Get
            Return _TipoParametro
        End Get
        Set(ByVal value As Integer?)
            _TipoParametro = value
        End Set
    End Property

    Protected Friend _TipoValor As Integer?

    Public Property TipoValor() As Integer?
        Get
            Return _TipoValor
        End Get
        Set(ByVal value As Integer?)
            _TipoValor = value
        End Set
    End Property

    Protected Friend _Unico As Boolean?

    Public Property Unico() As Boolean?
        Get
            Return _Unico
        End Get
        Set(ByVal value As Boolean?)
            _Unico = value
        End Set
    End Property

    Protected Friend _ValorBit As Boolean?

    Public Property ValorBit() As Boolean?
        Get
            Return _ValorBit
        End Get
        Set(ByVal value As Boolean?)
            _ValorBit = value
        End Set
    End Property

    Protected Friend _ValorDate As DateTime?

    Public Property ValorDate() As DateTime?
        Get
            Return _ValorDate
        End Get
        Set(ByVal value As DateTime?)
            _ValorDate = value
        End Set
    End Property

    Protected Friend _ValorInt As Integer?

    Public Property ValorInt() As Integer?
        Get
            Return _ValorInt
        End Get
        Set(ByVal value As Integer?)
            _ValorInt = value
        End Set
    End Property

    Protected Friend _ValorString As String

    ''' <summary>
    ''' When LimiteChars is set, its limit applies first; MAX_CHARS caps every value regardless.
    ''' With LimiteChars 20, a 25-character value fails with 20 in the message. With LimiteChars
    ''' 2000, a 1500-character value passes the first check and fails against 1000.
    ''' </summary>
    Public Property ValorString() As String
        Get
            Return _ValorString
        End Get
        Set(ByVal value As String)
            ' Nothing, empty and whitespace-only values skip both length checks and are stored as
            ' given.
            If Not String.IsNullOrWhiteSpace(value) Then
                If _LimiteChars.HasValue Then
                    If value.Length > _LimiteChars Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmParametrosEquipesColVALOR_STRING"), _LimiteChars.Value, value))
                End If
                If value.Length > MAX_CHARS Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmParametrosEquipesColVALOR_STRING"), MAX_CHARS, value))
            End If
            _ValorString = value
        End Set
    End Property

    Protected Friend _Tstamp As Integer?

    Public Property Tstamp() As Integer?
        Get
            Return _Tstamp
        End Get
        Set(ByVal value As Integer?)
            _Tstamp = value
        End Set
    End Property

    ''' <summary>
    ''' Clears the cached team first, so the next Equipe access builds a new object for whatever
    ''' CodEquipe the load sets.
    ''' </summary>
    Public Function Carrega(ByVal CodPe As Integer,
    Optional ByVal Trans As Object = Nothing) As Boolean

        _refCodEquipe = Nothing

        Return DBParametroEquipe.Carrega(Me, CodPe, Trans)
    End Function

    ''' <summary>
    ''' Tries the row for this team first and, if none is found, loads the global row for the same
    ''' TipoParametro, whose team code is Nothing. The caller cannot tell from the Boolean result
    ''' which of the two was loaded.
    ''' </summary>
    Public Function CarregaAK1(ByVal TipoParametro As Integer,
    ByVal CodEquipe As Integer?,
    Optional ByVal Trans As Object = Nothing) As Boolean

        _refCodEquipe = Nothing

        If CBool(DBParametroEquipe.CarregaAK1(Me, TipoParametro, CodEquipe, Trans)) Then
            Return True
        ElseIf CBool(DBParametroEquipe.CarregaAK1(Me, TipoParametro, Nothing, Trans)) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function CarregaArray(ByVal Filtro As FiltroParametroEquipe,
    Optional ByVal nMaxReg As Integer = 0,
    Optional ByVal Trans As Object = Nothing,
    Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOParametroEquipe()

        Return DBParametroEquipe.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function

    ''' <summary>
    ''' Returns one effective row per TipoParametro for the team. It loads every parameter with an
    ''' empty filter, keys the global rows by TipoParametro, then replaces entries with the team's
    ''' own rows. For example, a global type 3 row plus a team row of type 3 yields only the team
    ''' row, while a global type 4 with no team row stays global.
    ''' </summary>
    Public Shared Function CarregaArrayValoresEquipe(ByVal CodEquipe As Integer,
    Optional ByVal Trans As Object = Nothing,
    Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOParametroEquipe()

        Try

            Dim ArrPadrao As BOParametroEquipe() = BOParametroEquipe.CarregaArray(New FiltroParametroEquipe, 0, Trans, UseDB)
            Dim dValores As New Generic.Dictionary(Of Integer, BOParametroEquipe)

            'Carrega os padrões globais (que serão sobrepostos pelos locais)
            For Each oPe As BOParametroEquipe In (From l As BOParametroEquipe In ArrPadrao Where Not l.CodEquipe.HasValue)
                ' Add throws if two global rows share a TipoParametro; the catch below wraps that
                ' failure as an ApplicationException.
                dValores.Add(oPe.TipoParametro.Value, oPe)
            Next

            'Sobrepõe com os valores locais
            For Each oPe As BOParametroEquipe In (From l As BOParametroEquipe In ArrPadrao Where l.CodEquipe = CodEquipe)
                ' The indexer assignment replaces the global entry, or adds the type when it has
                ' no global row.
                dValores(oPe.TipoParametro.Value) = oPe
            Next

            Return dValores.Values.ToArray

        Catch ex As Exception
            Throw New ApplicationException(String.Format("Erro na carga do array de parâmetros da equipe: {0}", ex.Message), ex)
        End Try

    End Function

    ''' <summary>
    ''' Builds a map from team code to effective row for one parameter type. Key 0 holds the global
    ''' row, and each team gets either its own row or a copy of the global one.
    ''' </summary>
    Public Shared Function CarregaArrayValoresParametro(ByVal TipoParametro As Integer,
    Optional ByVal Trans As Object = Nothing,
    Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Generic.Dictionary(Of Integer, BOParametroEquipe)

        Try

            Dim ArrRet As New Generic.Dictionary(Of Integer, BOParametroEquipe)

            ' Every team code is collected so that each team receives an entry, even a team
            ' without its own row.
            Dim ArrEquipes As Generic.List(Of Integer) = (From l As BOEquipe In BOEquipe.CarregaArray(New FiltroEquipe, 0, Trans) Select l.CodEquipe.Value).ToList
            Dim ArrPadrao As BOParametroEquipe() = BOParametroEquipe.CarregaArray(New FiltroParametroEquipe With {.TipoParametro = TipoParametro}, 0, Trans, UseDB)

            'Carrega os padrões globais (que serão sobrepostos pelos locais)
            Dim oPadrao As BOParametroEquipe = ArrPadrao.ToList.Find(Function(l) Not l.CodEquipe.HasValue)
            'Trata o padrão global (não local)
            ArrRet.Add(0, oPadrao)

            'Cria um padrão local para cada equipe
            For Each nCodEquipe As Integer In If(oPadrao Is Nothing, New Generic.List(Of Integer), ArrEquipes)
                ' MemberwiseClone makes a shallow copy of the global row. Clearing CodPe marks the
                ' copy as an unsaved default, which is what ToString(Nome) reads as "(Padrão)".
                ' Setting CodEquipe assigns it to the team.
                Dim oEq_Pe As BOParametroEquipe = oPadrao.MemberwiseClone
                oEq_Pe.CodPe = Nothing
                oEq_Pe.CodEquipe = nCodEquipe
                ArrRet.Add(nCodEquipe, oEq_Pe)
            Next

            'Sobrepõe com os valores locais
            For Each oPe As BOParametroEquipe In (From l As BOParametroEquipe In ArrPadrao.ToList Where l.CodEquipe.HasValue).ToList
                ' Rows saved for a team replace the cloned defaults. If there is no global row, no
                ' clones are made, so only teams with their own rows appear, beside key 0 holding
                ' Nothing.
                ArrRet(oPe.CodEquipe.Value) = oPe
            Next

            Return ArrRet

        Catch ex As Exception
            Throw New ApplicationException(String.Format("Erro na carga do array de valores do parâmetro: {0}", ex.Message), ex)
        End Try

    End Function

    ''' <summary>
    ''' oList is late-bound and must expose an Items collection. The first entry uses value 0 for
    ''' global defaults, matching key 0 in CarregaArrayValoresParametro, and the teams follow with
    ''' their codes.
    ''' </summary>
    Public Shared Sub CarregaListaEquipes(ByVal oList As Object,
    ByVal Filtro As FiltroParametroEquipe,
    Optional ByVal nMaxReg As Integer = 0,
    Optional ByVal Trans As Object = Nothing,
    Optional ByVal UseDB As eDatabases = eDatabases.Producao)

        oList.Items.Clear()

        oList.Items.Add(New SyleNia.ListItem(ML.Valor("wPadroesGLobais"), 0))

        For Each oEquipe In BOEquipe.CarregaArray(New FiltroEquipe, nMaxReg, Trans)
            oList.Items.Add(New SyleNia.ListItem(oEquipe.Nome, oEquipe.CodEquipe.Value))
        Next
    End Sub

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)

        ' In Visual Basic, comparing Nothing with String.Empty using = is True, so an unset name
        ' is rejected here as well.
        If _Nome = String.Empty Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmParametrosEquipesColNOME")))
        If Not _TipoParametro.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmParametrosEquipesColTIPO_PARAMETRO")))
        If Not _TipoValor.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmParametrosEquipesColTIPO_VALOR")))
        If Not _Unico.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmParametrosEquipesColUNICO")))

        ' The uniqueness check runs only for rows flagged Unico, and before the save so a
        ' duplicate never reaches the database.
        If _Unico.Value Then TestaValorUnico(Trans)

        DBParametroEquipe.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' For each value type, it queries rows of the same TipoParametro holding the same value. Only
    ''' the first match is examined: if it is this row (same CodPe), saving proceeds; otherwise the
    ''' message names that row's team code or the global-defaults label. An unsaved row (no CodPe)
    ''' fails on any match. An empty value slot skips the query.
    ''' </summary>
    Private Sub TestaValorUnico(Optional ByVal Trans As Object = Nothing)
        If Not TipoValor.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmParametrosEquipesColTIPO_VALOR")))
        Select Case CType(_TipoValor.Value, eTiposValorParametro)
            Case eTiposValorParametro.Bit
                If ValorBit.HasValue Then
                    Dim Arr As BOParametroEquipe() = CarregaArray(New FiltroParametroEquipe With {.ValorBit = Me.ValorBit, .TipoParametro = Me.TipoParametro.Value}, 0, Trans, _DefaultDB)
                    If Arr.Length > 0 Then
                        If Me.CodPe.HasValue AndAlso Me.CodPe.Value = Arr(0).CodPe.Value Then
                            ' É a mesma linha
                        Else
                            Throw New ApplicationException(String.Format("Este valor de parâmetro já está cadastrado para a equipe '{0}' ", If(Arr(0).CodEquipe.HasValue, Arr(0).CodEquipe.Value.ToString, ML.Valor("wPadroesGLobais"))))
                        End If
                    End If
                End If
            Case eTiposValorParametro.Data
                If ValorDate.HasValue Then
                    Dim Arr As BOParametroEquipe() = CarregaArray(New FiltroParametroEquipe With {.ValorDate = Me.ValorDate, .TipoParametro = Me.TipoParametro.Value}, 0, Trans, _DefaultDB)
                    If Arr.Length > 0 Then
                        If Me.CodPe.HasValue AndAlso Me.CodPe.Value = Arr(0).CodPe.Value Then
                            ' É a mesma linha
                        Else
                            Throw New ApplicationException(String.Format("Este valor de parâmetro já está cadastrado para a equipe '{0}' ", If(Arr(0).CodEquipe.HasValue, Arr(0).CodEquipe.Value.ToString, ML.Valor("wPadroesGLobais"))))
                        End If
                    End If
                End If
            Case eTiposValorParametro.Inteiro
                If ValorInt.HasValue Then
                    Dim Arr As BOParametroEquipe() = CarregaArray(New FiltroParametroEquipe With {.ValorInt = Me.ValorInt, .TipoParametro = Me.TipoParametro.Value}, 0, Trans, _DefaultDB)
                    If Arr.Length > 0 Then
                        If Me.CodPe.HasValue AndAlso Me.CodPe.Value = Arr(0).CodPe.Value Then
                            ' É a mesma linha
                        Else
                            Throw New ApplicationException(String.Format("Este valor de parâmetro já está cadastrado para a equipe '{0}' ", If(Arr(0).CodEquipe.HasValue, Arr(0).CodEquipe.Value.ToString, ML.Valor("wPadroesGLobais"))))
                        End If
                    End If
                End If
            Case eTiposValorParametro.Texto
                If Not String.IsNullOrWhiteSpace(ValorString) Then
                    Dim Arr As BOParametroEquipe() = CarregaArray(New FiltroParametroEquipe With {.ValorString = Me.ValorString, .TipoParametro = Me.TipoParametro.Value}, 0, Trans, _DefaultDB)
                    If Arr.Length > 0 Then
                        If Me.CodPe.HasValue AndAlso Me.CodPe.Value = Arr(0).CodPe.Value Then
                            ' É a mesma linha
                        Else
                            Throw New ApplicationException(String.Format("Este valor de parâmetro já está cadastrado para a equipe '{0}' ", If(Arr(0).CodEquipe.HasValue, Arr(0).CodEquipe.Value.ToString, ML.Valor("wPadroesGLobais"))))
                        End If
                    End If
                End If
            Case Else
                ' Não será testado se for TipoSocorro, Gravidade ou Acionamento, 
                '  permitindo apenas que as listas de CIDs sejam cadastradas em cada equipe
        End Select
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Only saved rows can be removed; the message is assembled from ML lookups.
        If Not _CodPe.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabPARAMETROS_EQUIPESSingular").ToLower))
        DBParametroEquipe.Remove(Me, Trans)
    End Sub

    ''' <summary>
    ''' Formats the active value slot for display, with "&lt;indefinido&gt;" for an empty slot in
    ''' most types. No TipoValor gives an empty string. Texto and unlisted types return ValorString
    ''' as is, which may be Nothing.
    ''' </summary>
    Public Function TextoValor() As String
        If TipoValor.HasValue Then
            Dim ET As eTiposValorParametro = CType(TipoValor.Value, eTiposValorParametro)
            Select Case ET
                Case eTiposValorParametro.Bit
                    Return If(ValorBit.HasValue, ValorBit.Value.ToString, "<indefinido>")
                Case eTiposValorParametro.Data
                    ' Date and time use the current culture's short formats, joined by a space.
                    Return If(ValorDate.HasValue, String.Format("{0} {1}", ValorDate.Value.ToShortDateString, ValorDate.Value.ToShortTimeString), "<indefinido>")
                Case eTiposValorParametro.Inteiro
                    Return If(ValorInt.HasValue, ValorInt.Value.ToString, "<indefinido>")
                Case eTiposValorParametro.Texto
                    Return ValorString
                Case eTiposValorParametro.TipoSolicitante
                    Dim T As String = "<indefinido>"
                    ' TipoSolicitante and TipoSocorro keep an id in ValorInt and query the
                    ' database for each call to resolve it to a name. A failed load leaves
                    ' "<indefinido>".
                    If ValorInt.HasValue Then
                        Dim oSolic As New BOSolicitante
                        If oSolic.Carrega(ValorInt.Value) Then
                            T = oSolic.Nome
                        End If
                    End If
                    Return T
                Case eTiposValorParametro.TipoSocorro
                    Dim T As String = "<indefinido>"
                    If ValorInt.HasValue Then
                        Dim oTS As New BOTipoSocorro
                        If oTS.Carrega(ValorInt.Value) Then
                            T = oTS.ToString
                        End If
                    End If
                    Return T
                Case eTiposValorParametro.Gravidade
                    Dim T As String = "<indefinido>"
                    If ValorInt.HasValue Then
                        ' Gravidade and Acionamento cast ValorInt to their enum and convert it to
                        ' text without a database call.
                        T = BOGravidades.Valor2Texto(CType(ValorInt.Value, eGravidades))
                    End If
                    Return T
                Case eTiposValorParametro.Acionamento
                    Dim T As String = "<indefinido>"
                    If ValorInt.HasValue Then
                        T = BOCodigoAcionamento.Valor2Texto(CType(ValorInt.Value, eCodigoAcionamento))
                    End If
                    Return T
                Case Else
                    Return Me.ValorString
            End Select
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Removes every row for the team inside one transaction, committing only if all removals
    ''' succeed. The exception is stored and thrown after the rollback, so the transaction is always
    ''' finalized before the caller sees the failure.
    ''' </summary>
    Public Shared Sub RemoveEquipe(ByVal CodEquipe As Integer)
        Dim Excecao As ApplicationException = Nothing
        Dim Trans As Object = Nothing
        Try
            Trans = DBControl.CriaTransacao
            ' The query itself is not given Trans; only the removals below run inside the
            ' transaction.
            Dim Arr As BOParametroEquipe() = CarregaArray(New FiltroParametroEquipe With {.CodEquipe = CodEquipe})
            For Each oPar As BOParametroEquipe In Arr
                oPar.Remove(Trans)
            Next
            DBControl.FinalizaTransacao(Trans, True)
        Catch ex As Exception
            Excecao = New ApplicationException(String.Format("Não foi possível remover os parâmetros da equipe {0}: {1}", CodEquipe, ex.Message), ex)
            DBControl.FinalizaTransacao(Trans, False)
        End Try

        If Not Excecao Is Nothing Then Throw Excecao
    End Sub

    ''' <summary>
    ''' Produces name, a tab, then the value. A global row with Unico set shows
    ''' "&lt;Indefinido&gt;", since a unique value is not meant to be shared as a default. Other
    ''' global rows get the "(Padrão)" suffix, and team rows show the plain value.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim ts As New StringBuilder(Me.Nome)
        ts.Append(vbTab)
        If Not Me.CodEquipe.HasValue Then
            If Me.Unico.HasValue AndAlso Me.Unico.Value Then
                ts.Append("<Indefinido>")
            Else
                ts.AppendFormat("{0} (Padrão)", TextoValor)
            End If
        Else
            ts.Append(TextoValor)
        End If

        Return ts.ToString
    End Function

    ''' <summary>
    ''' Same layout as ToString, but takes the label from the caller and tests CodPe instead of
    ''' CodEquipe. The team copies built in CarregaArrayValoresParametro have CodPe cleared, so they
    ''' display as defaults even though they carry a team code.
    ''' </summary>
    Public Overloads Function ToString(ByVal Nome As String) As String
        Dim ts As New StringBuilder(Nome)
        ts.Append(vbTab)
        If Not Me.CodPe.HasValue Then
            If Me.Unico.HasValue AndAlso Me.Unico.Value Then
                ts.Append("<Indefinido>")
            Else
                ts.AppendFormat("{0} (Padrão)", TextoValor)
            End If
        Else
            ts.Append(TextoValor)
        End If

        Return ts.ToString
    End Function

End Class
