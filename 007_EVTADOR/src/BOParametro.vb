' Holds one configuration parameter. It has a type code, an optional central, a declared value
' kind and one value slot per kind (bit, date, integer, string, long text, bytes), and a row with
' no central acts as the default for every central. Property setters enforce length limits as
' values are assigned, Salva checks that only the slot matching TipoValor is filled and applies a
' few per-type rules, and all loading, saving and removal goes through DBParametro. Reads fall
' back from a central's own row to the default row in two ways: CarregaAK1 and the Extrai
' functions query the database on each call, while the Cache functions search a shared list loaded
' once on first use. The string setters check against the current LimiteChars, so LimiteChars must
' be assigned before ValorString or ValorText for its limit to apply.
Imports EVTADOR.SOSDaldaren
Imports TeldeRex

Public Class BOParametro

    ''' <summary>
    ''' Hard upper bound for ValorString, applied after any LimiteChars check; ValorText has no such
    ''' cap in this class.
    ''' </summary>
    Public Const MAX_CHARS As Integer = 4000

#Region "Logica de Negocio"


#Region "Propriedades do Objeto"

    ''' <summary>
    ''' Database selector exposed as CurrentDB. Central reads it and copies it into the BOCentral it
    ''' builds, while the DBParametro calls receive the whole object.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Public Property CurrentDB As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing marks a default parameter that applies to every central that has no row of its own;
    ''' CarregaAK1 and CacheParametro fall back to such rows.
    ''' </summary>
    Protected Friend _CodCentral As Integer?
    Public Property CodCentral As Integer?
        Get
            Return _CodCentral
        End Get
        Set(ByVal value As Integer?)
            _CodCentral = value
        End Set
    End Property

    ''' <summary>
    ''' Lazily built BOCentral behind Central. ZeraObjeto clears it, so the next read rebuilds it.
    ''' </summary>
    Protected Friend _refCodCentral As BOCentral
    Public ReadOnly Property Central As BOCentral
        Get
            ' Decides whether the cached BOCentral can be reused. It is rebuilt or reloaded when
            ' none exists yet, when this parameter has no central, when the cached one has no
            ' code, or when its code differs from CodCentral. Example: cached central 3 with
            ' CodCentral changed to 5 reloads with Carrega(5), while cached 5 with CodCentral 5 is
            ' returned as is.
            Dim ForcaReload As Boolean = False
            If _refCodCentral Is Nothing Then
                _refCodCentral = New BOCentral
                _refCodCentral.CurrentDB = _DefaultDB
                ForcaReload = True
            End If
            If Not (ForcaReload) And (Not _CodCentral.HasValue) Then
                ForcaReload = True
            End If
            If Not (ForcaReload) And (Not _refCodCentral.CodCentral.HasValue) Then
                ForcaReload = True
            End If
            ' AndAlso matters here: when an earlier test already forced a reload, one of the two
            ' values may be Nothing, and reading .Value would throw.
            If Not (ForcaReload) AndAlso Not (_refCodCentral.CodCentral.Value = _CodCentral.Value) Then
                ForcaReload = True
            End If
            If ForcaReload Then
                ' With no central, every access returns a fresh, empty BOCentral and loads
                ' nothing. Otherwise the existing instance is reused and reloaded from the
                ' database by code.
                If Not (_CodCentral.HasValue) Then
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

    Protected Friend _CodParametro As Integer?
    Public Property CodParametro As Integer?
        Get
            Return _CodParametro
        End Get
        Set(ByVal value As Integer?)
            _CodParametro = value
        End Set
    End Property

    Protected Friend _Descricao As String
    Public Property Descricao As String
        Get
            Return _Descricao
        End Get
        Set(ByVal value As String)
            ' The 500-character limit is checked on assignment, so an oversized description is
            ' rejected before Salva is ever called; the error message includes the rejected text.
            If value.Length > 500 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmParametrosColDESCRICAO"), "500", value))
            End If
            _Descricao = value
        End Set
    End Property

    Protected Friend _Especifico As Boolean?
    Public Property Especifico As Boolean?
        Get
            Return _Especifico
        End Get
        Set(ByVal value As Boolean?)
            _Especifico = value
        End Set
    End Property

    ''' <summary>
    ''' Optional per-parameter length limit, read by the ValorString and ValorText setters at the
    ''' moment they are assigned. Changing it later does not re-check a value already stored.
    ''' </summary>
    Protected Friend _LimiteChars As Integer?
    Public Property LimiteChars As Integer?
        Get
            Return _LimiteChars
        End Get
        Set(ByVal value As Integer?)
            _LimiteChars = value
        End Set
    End Property

    Protected Friend _Nome As String
    Public Property Nome As String
        Get
            Return _Nome
        End Get
        Set(ByVal value As String)
            ' Same assignment-time rule as Descricao, with a limit of 50 characters.
            If value.Length > 50 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmParametrosColNOME"), "50", value))
            End If
            _Nome = value
        End Set
    End Property

    Protected Friend _TipoParametro As Integer?
    Public Property TipoParametro As Integer?
        Get
            Return _TipoParametro
        End Get
        Set(ByVal value As Integer?)
            _TipoParametro = value
        End Set
    End Property

    Protected Friend _TipoValor As Integer?
    Public Property TipoValor As Integer?
        Get
            Return _TipoValor
        End Get
        Set(ByVal value As Integer?)
            _TipoValor = value
        End Set
    End Property

    Protected Friend _ValorBit As Boolean?
    Public Property ValorBit As Boolean?
        Get
            Return _ValorBit
        End Get
        Set(ByVal value As Boolean?)
            _ValorBit = value
        End Set
    End Property

    Protected Friend _ValorDate As DateTime?
    Public Property ValorDate As DateTime?
        Get
            Return _ValorDate
        End Get
        Set(ByVal value As DateTime?)
            _ValorDate = value
        End Set
    End Property

    Protected Friend _ValorInt As Integer?
    Public Property ValorInt As Integer?
        Get
            Return _ValorInt
        End Get
        Set(ByVal value As Integer?)
            _ValorInt = value
        End Set
    End Property

    Protected Friend _ValorString As String
    Public Property ValorString As String
        Get
            Return _ValorString
        End Get
        Set(ByVal value As String)
            ' Null, empty or whitespace-only values skip both length checks and are stored as
            ' given. Otherwise LimiteChars is checked first, then MAX_CHARS. With LimiteChars 10,
            ' a 12-character value fails the first check; with LimiteChars 5000, a 4500-character
            ' value passes it but fails the 4000 cap.
            If Not (String.IsNullOrWhiteSpace(value)) Then
                If _LimiteChars.HasValue Then
                    If (value.Length > _LimiteChars) Then
                        Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmParametrosColVALOR_STRING"), _LimiteChars.Value, value))
                    End If
                End If
                If (value.Length > MAX_CHARS) Then
                    Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmParametrosColVALOR_STRING"), MAX_CHARS, value))
                End If
            End If
            _ValorString = value
        End Set
    End Property

    Protected Friend _ValorText As String
    Public Property ValorText As String
        Get
            Return _ValorText
        End Get
        Set(ByVal value As String)
            ' Only LimiteChars bounds this value. With LimiteChars unset, any length is stored,
            ' since MAX_CHARS is not applied here.
            If Not (String.IsNullOrWhiteSpace(value)) AndAlso _LimiteChars.HasValue Then
                If (value.Length > _LimiteChars) Then
                    Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmParametrosColVALOR_STRING"), _LimiteChars.Value, value))
                End If
            End If
            _ValorText = value
        End Set
    End Property

    Protected Friend _ValorImage() As Byte
    Public Property ValorImage As Byte()
        Get
            Return _ValorImage
        End Get
        Set(ByVal value As Byte())
            _ValorImage = value
        End Set
    End Property

    Protected Friend _Tstamp As Integer?
    Public Property Tstamp As Integer?
        Get
            Return _Tstamp
        End Get
        Set(ByVal value As Integer?)
            _Tstamp = value
        End Set
    End Property


#End Region

#Region "Inicializa Objeto"

    ''' <summary>
    ''' Returns every field to its unloaded state. Strings become String.Empty rather than Nothing,
    ''' which is what Salva's consistency checks compare against, and _DefaultDB is left unchanged.
    ''' </summary>
    Protected Sub ZeraObjeto()

        _CodCentral = Nothing
        _refCodCentral = Nothing
        _CodParametro = Nothing
        _Descricao = String.Empty
        _Especifico = Nothing
        _LimiteChars = Nothing
        _Nome = String.Empty
        _TipoParametro = Nothing
        _TipoValor = Nothing
        _ValorBit = Nothing
        _ValorDate = Nothing
        _ValorInt = Nothing
        _ValorString = String.Empty
        _ValorText = String.Empty
        _ValorImage = Nothing
        _Tstamp = Nothing

    End Sub

#End Region

#Region "Funcoes de Carga"

    Public Function CarregaPK(ByVal CodParametro As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

        ' Fills this instance from the row with the given key; the Boolean result comes straight
        ' from DBParametro.
        Return DBParametro.CarregaPK(Me, CodParametro, Trans)

    End Function

    ''' <summary>
    ''' Loads the parameter of the given type for a central, or the default when nCodCentral is
    ''' Nothing. If a central is given and has no row of its own, the default row is loaded instead
    ''' and then relabelled: the key is cleared and CodCentral is set, so the object looks like an
    ''' unsaved central-specific parameter carrying the default's values. Returns False only when
    ''' neither row exists.
    ''' </summary>
    Public Function CarregaAK1(ByVal nTipoParametro As eParametros, Optional ByVal nCodCentral As Integer? = Nothing,
                     Optional ByVal Trans As Object = Nothing) As Boolean


        If DBParametro.CarregaAK1(Me, nTipoParametro, nCodCentral, Trans) Then
            Return True
        Else
            If nCodCentral.HasValue Then
                ' Humm, vamos procurar uma padrão e trazer os dados dele para este ...
                If DBParametro.CarregaAK1(Me, nTipoParametro, Nothing, Trans) Then
                    ' Achamos um parametro então devemos deixar como o centro deste parametro
                    ' definido pelo nCodCentral ...
                    ' Estamos cópiando este parametro padrão porque ele será usado por um 
                    ' objeto BOControleParametros que iremos associar com o BOCentral deste
                    ' parametro, se a gente não fizer isto este parametro vaza para carrega
                    ' os parametros dos demais centrais.
                    CodParametro = Nothing
                    CodCentral = nCodCentral
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End If

    End Function

    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal FiltroTipoParametro As eParametros?, ByVal FiltroRegiao As Integer?,
                           Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)

        ' Runs the same query as CarregaListaAK1Excecao, with no exception list.
        DBParametro.CarregaListaAK1Excecao(oList, FiltroTipoParametro, FiltroRegiao, Nothing, nMaxReg, Trans)

    End Sub
    Public Shared Sub CarregaListaPadrao(ByVal oList As Object, Optional ByVal Trans As Object = Nothing)

        DBParametro.CarregaListaPadrao(oList, Trans)

    End Sub
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal FiltroTipoParametro As eParametros?, ByVal FiltroRegiao As Integer?, oExceptionList As Object,
                           Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)

        DBParametro.CarregaListaAK1Excecao(oList, FiltroTipoParametro, FiltroRegiao, oExceptionList, nMaxReg, Trans)

    End Sub


    Public Shared Function CarregaArray(ByVal Filtro As FiltroParametro,
                             Optional ByVal nMaxReg As Integer = 0,
                             Optional ByVal Trans As Object = Nothing,
                             Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOParametro()

        ' CacheParametro calls this with a Nothing filter to fill its cache; UseDB defaults to
        ' Producao.
        Return DBParametro.CarregaArray(Filtro, nMaxReg, Trans, UseDB)

    End Function
#End Region

#Region "Metodos do Objeto"

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' Every check below runs before a transaction is opened, so an invalid object throws
        ' without touching the database.
        Dim bTransExterna As Boolean = True

        'Validações
        If Not _Especifico.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmParametrosColESPECIFICO")))
        End If
        If _Nome = String.Empty Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmParametrosColNOME")))
        End If
        If Not _TipoParametro.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmParametrosColTIPO_PARAMETRO")))
        End If
        If Not _TipoValor.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmParametrosColTIPO_VALOR")))
        End If
        ' Each TipoValor allows only its own slot to be filled, and any other filled slot aborts
        ' the save. And and Or evaluate every operand here, but none of them reads .Value, so
        ' evaluating all of them cannot throw. A Nothing ValorString compares equal to
        ' String.Empty in Visual Basic, so Nothing and empty both count as unfilled.
        If (Me.TipoValor.Value = eTiposValorParametro.Bit) And (ValorDate.HasValue Or ValorInt.HasValue Or ValorString <> String.Empty Or ValorImage IsNot Nothing Or Not (String.IsNullOrWhiteSpace(Me.ValorText))) Then
            Throw New ApplicationException("EP: Tipo de Parâmetro Bit contém valores em colunas de outros tipos.")
        End If
        If (Me.TipoValor.Value = eTiposValorParametro.Data) And (ValorBit.HasValue Or ValorInt.HasValue Or ValorString <> String.Empty Or ValorImage IsNot Nothing Or Not (String.IsNullOrWhiteSpace(Me.ValorText))) Then
            Throw New ApplicationException("EP: Tipo de Parâmetro Data contém valores em colunas de outros tipos.")
        End If
        If (Me.TipoValor.Value = eTiposValorParametro.Inteiro) And (ValorDate.HasValue Or ValorBit.HasValue Or ValorString <> String.Empty Or ValorImage IsNot Nothing Or Not (String.IsNullOrWhiteSpace(Me.ValorText))) Then
            Throw New ApplicationException("EP: Tipo de Parâmetro Inteiro contém valores em colunas de outros tipos.")
        End If
        ' Texto keeps its value in ValorString and TextoLongo keeps its value in ValorText, so
        ' each type forbids the other's slot. Example: TipoValor Texto with ValorString "abc" and
        ' ValorText "   " passes, because whitespace-only text counts as empty.
        If (Me.TipoValor.Value = eTiposValorParametro.Texto) And (ValorBit.HasValue Or ValorDate.HasValue Or ValorInt.HasValue Or ValorImage IsNot Nothing Or Not (String.IsNullOrWhiteSpace(Me.ValorText))) Then
            Throw New ApplicationException("EP: Tipo de Parâmetro Texto contém valores em colunas de outros tipos.")
        End If
        If (Me.TipoValor.Value = eTiposValorParametro.TextoLongo) And (ValorBit.HasValue Or ValorDate.HasValue Or ValorInt.HasValue Or ValorImage IsNot Nothing Or Not (String.IsNullOrWhiteSpace(Me.ValorString))) Then
            Throw New ApplicationException("EP: Tipo de Parâmetro Texto Longo contém valores em colunas de outros tipos.")
        End If
        ' Arquivo rejects only bit, date and long-text values, so the integer, string and image
        ' slots may all be filled together. Types not listed above, such as Procurador or
        ' ListaCodigos, get no slot check at all.
        If (Me.TipoValor.Value = eTiposValorParametro.Arquivo) And (ValorBit.HasValue Or ValorDate.HasValue Or Not (String.IsNullOrWhiteSpace(Me.ValorText))) Then
            Throw New ApplicationException("EP: Tipo de Parâmetro Arquivo contém valores em colunas de outros tipos.")
        End If

        'Regras de Negócio
        ValidaValueParametros()

        'Valida habilitação de parametros tipo 128 e tipo 129
        If TipoParametro = eParametros.EquipeConsistirTipoVeiculo AndAlso ValorBit Then
            ' Reached only when one of these two parameters is being switched on (ValorBit True);
            ' a Nothing or False ValorBit skips the check. A non-empty message from the evaluator
            ' aborts the save, with that message as the error.
            Dim Msg As String = EVTADOR.Parametros.Parametro128.AvaliaHabilitarParametro()
            If Not (String.IsNullOrWhiteSpace(Msg)) Then
                Throw New ApplicationException(Msg)
            End If
        End If
        If TipoParametro = eParametros.EquipeConsistirCidadeVeiculo AndAlso ValorBit Then
            Dim Msg As String = EVTADOR.Parametros.Parametro129.AvaliaHabilitarParametro()
            If Not (String.IsNullOrWhiteSpace(Msg)) Then
                Throw New ApplicationException(Msg)
            End If
        End If


        Try
            ' bTransExterna is True when the caller passed a transaction. False means this
            ' method opened it and must commit or roll back. The transaction opened here
            ' always targets Producao, not CurrentDB.
            If Trans Is Nothing Then
                bTransExterna = False
                Trans = DBControl.CriaTransacao(eDatabases.Producao)
            End If
            DBParametro.Salva(Me, Trans)

            ' Only parameter types strictly between 2000 and 2199 mark the update: 2100 is marked,
            ' while 2000 and 2199 are not. The mark is written inside the same transaction, so it
            ' commits or rolls back together with the save.
            If TipoParametro.Value > 2000 And TipoParametro.Value < 2199 Then
                DBSOSAtualizacao.MarcaAtualizacao(BOSOSAtualizacao.eSOSTipoAtualizacao.Parametros, Trans)
            End If

            ' An external transaction is left open for the caller to finish.
            If Not (bTransExterna) Then
                DBControl.FinalizaTransacao(Trans, True)
            End If
        Catch ex As Exception
            ' A failure while rolling back is only written to the event log, so the bare Throw
            ' below still rethrows the original exception with its stack trace intact.
            Try
                If Not (bTransExterna) Then
                    DBControl.FinalizaTransacao(Trans, False)
                End If
            Catch exFatal As Exception
                BOUtil.EventMsg(exFatal.ToString, EventLogEntryType.Error, BOUtil.eEventID.Indefinido)
            End Try
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Per-type integer rules that run after the slot checks. A Nothing ValorInt is rejected only
    ''' for IdConsultaHospSOS2. For the other two types, Nothing &lt;= 0 yields Nothing, which If
    ''' treats as False, so only a stored value of zero or less fails. Every other type passes
    ''' unchecked.
    ''' </summary>
    Private Sub ValidaValueParametros()

        Try
            Dim valida As Boolean?

            'Para alguns grupos de regras não é permitido valor menor ou igual a zero
            valida = ValorInt <= 0 OrElse Not ValorInt.HasValue
            ' The If keeps the computed result only for this type and uses False for all others.
            ' Example: ValorInt 0 or Nothing throws here, while ValorInt 7 passes.
            valida = If(Me.TipoParametro = eParametros.IdConsultaHospSOS2, valida, False) 'Id da consulta hospitalar
            If valida Then
                Throw New ApplicationException("EP: Valor inválido" & Environment.NewLine & "Valor deve ser maior que 0.")
            End If

            valida = ValorInt <= 0
            valida = If(Me.TipoParametro = eParametros.IdAreaProcedimentoCobertura, valida, False) 'Id da área do procedimento de cobertura
            If valida Then
                Throw New ApplicationException("EP: Valor inválido." & Environment.NewLine & "Valor deve ser maior que 0.")
            End If

            valida = ValorInt <= 0
            valida = If(Me.TipoParametro = eParametros.CodigoGrupoEventoDropEstendido, valida, False) 'Grupo de Evento para o Drop estendido
            If valida Then
                Throw New ApplicationException("EP: Valor inválido." & Environment.NewLine & "Valor deve ser maior que 0.")
            End If

        Catch ex As Exception
            Throw
        End Try

    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)

        ' Resto das regras de negócio
        If Not _CodParametro.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabPARAMETROSSingular").ToLower()))
        End If

        ' Unlike Salva, no transaction is opened here; Trans, possibly Nothing, goes straight to
        ' DBParametro.Remove with no local commit or rollback.
        DBParametro.Remove(Me, Trans)

    End Sub

    ''' <summary>
    ''' Only a saved default parameter (key set, Especifico True, no central) can be promoted, and a
    ''' Nothing or False Especifico gives the same error. As in Remove, the transaction is passed
    ''' through with no local commit or rollback.
    ''' </summary>
    Public Sub TornarPadrao(Optional ByVal Trans As Object = Nothing)

        ' Validações
        If Not _CodParametro.HasValue Then
            Throw New ApplicationException("EP: Este parâmetro ainda não foi salvo logo não pode se tornar um padrão.")
        End If
        If Not _Especifico.HasValue Then
            Throw New ApplicationException("EP: Este parâmetro não é específico das centrais.")
        End If
        If Not _Especifico.Value Then
            Throw New ApplicationException("EP: Este parâmetro não é específico das centrais.")
        End If
        If _CodCentral.HasValue Then
            Throw New ApplicationException("EP: Este parâmetro pertence a uma central, apenas parâmetros padrão podem ser propagados.")
        End If

        DBParametro.TornarPadrao(Me, Trans)

    End Sub

#End Region

#Region "Metodos Staticos - Como o Get do PAR"

    ''' <summary>
    ''' Each Extrai function builds a throwaway object and calls CarregaAK1. So it queries the
    ''' database on every call and falls back to the default row when the central has none. This one
    ''' returns ValorInt without checking TipoValor, and Nothing when no row is found.
    ''' </summary>
    Public Shared Function ExtraiValorInt(ByVal par As eParametros,
                                   Optional ByVal CodCentral As Integer? = Nothing,
                                   Optional ByVal Trans As Object = Nothing) As Integer?
        Dim OB As New BOParametro
        If OB.CarregaAK1(par, CodCentral, Trans) Then
            Return OB.ValorInt
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function ExtraiValorTexto(ByVal par As eParametros,
                                   Optional ByVal CodCentral As Integer? = Nothing,
                                   Optional ByVal Trans As Object = Nothing) As String

        Dim OB As New BOParametro
        If OB.CarregaAK1(par, CodCentral, Trans) Then
            ' Returns the long-text slot, or String.Empty when no row exists; ExtraiValorString
            ' reads ValorString instead.
            Return OB.ValorText
        Else
            Return String.Empty
        End If

    End Function

    Public Shared Function ExtraiValorString(ByVal par As eParametros,
                                      Optional ByVal CodCentral As Integer? = Nothing,
                                      Optional ByVal Trans As Object = Nothing) As String

        Dim OB As New BOParametro

        If OB.CarregaAK1(par, CodCentral, Trans) Then

            Return OB.ValorString

        Else

            Return String.Empty

        End If

    End Function

    Public Shared Function ExtraiValorBoolean(ByVal par As eParametros,
                                       Optional ByVal CodCentral As Integer? = Nothing,
                                       Optional ByVal Trans As Object = Nothing) As Boolean?

        Dim OB As New BOParametro

        ' A row whose TipoValor is not Bit is treated like a missing row and yields Nothing rather
        ' than an error.
        If OB.CarregaAK1(par, CodCentral, Trans) AndAlso (OB.TipoValor = eTiposValorParametro.Bit) Then

            Return OB.ValorBit

        Else

            Return Nothing

        End If


    End Function

    Public Shared Function ExtraiValorDate(ByVal par As eParametros,
                                       Optional ByVal CodCentral As Integer? = Nothing,
                                       Optional ByVal Trans As Object = Nothing) As Date?
        Dim OB As New BOParametro
        ' Same rule as ExtraiValorBoolean: a row that exists but is not of type Data yields
        ' Nothing.
        If OB.CarregaAK1(par, CodCentral, Trans) AndAlso (OB.TipoValor = eTiposValorParametro.Data) Then
            Return OB.ValorDate
        Else
            Return Nothing
        End If
    End Function

#Region "Metodos Staticos para utilizacao em todos Web Services guia unica"

    ' Esta é uma versão deste metodo que utiliza o Cache, para web services ...

    Private Shared _cache As List(Of BOParametro)

    ''' <summary>
    ''' Finds a parameter in a shared, process-wide list loaded from the database on first use.
    ''' Nothing in this class clears _cache once it is set, so the Cache functions do not see later
    ''' changes in the database.
    ''' </summary>
    Private Shared Function CacheParametro(ByVal Tipo As eParametros, ByVal CodCentral As Integer?) As BOParametro

        If _cache Is Nothing Then
            Try
                Dim lista As New List(Of BOParametro)
                Dim BOS() As BOParametro = BOParametro.CarregaArray(Nothing)
                For f As Integer = 0 To BOS.Length - 1
                    lista.Add(BOS(f))
                Next
                ' The list is shared only once it is fully loaded, so no other call reads it
                ' while it is being filled.
                _cache = lista
            Catch
                ' Leave the cache as Nothing so the next call retries the load.
                _cache = Nothing
                Throw
            End Try
        End If

        ' Looks for the central's own row first, then for the default row, and the first match in
        ' list order wins. Example: with rows of this type for central 5 and for no central,
        ' CodCentral 5 gets the central row, while CodCentral 7 or Nothing gets the default row.
        ' Nothing is returned only when neither row exists, and rows whose TipoParametro is
        ' Nothing never match.
        If CodCentral.HasValue Then
            Dim lDaCentral As IList = (From p As BOParametro In _cache Where (p.TipoParametro = CInt(Tipo)) AndAlso (p.CodCentral.HasValue) AndAlso (p.CodCentral = CodCentral)).ToList
            If lDaCentral.Count > 0 Then
                Return DirectCast(lDaCentral(0), BOParametro)
            End If
        End If

        ' Se não acharmos o parametro para a central então procuramos por um parametro stantard ...
        Dim lPadrao As IList = (From p As BOParametro In _cache Where (p.TipoParametro = CInt(Tipo)) AndAlso (p.CodCentral.HasValue = False)).ToList
        If lPadrao.Count > 0 Then
            Return DirectCast(lPadrao(0), BOParametro)
        End If

        Return Nothing

    End Function

    Public Shared Function CacheValorBit(ByVal Tipo As eParametros, Optional ByVal CodCentral As Integer? = Nothing) As Boolean?

        ' Unlike ExtraiValorBoolean, a row of the wrong value type throws here instead of
        ' returning Nothing; a missing row still returns Nothing.
        Dim Parm As BOParametro = BOParametro.CacheParametro(Tipo, CodCentral)
        If Parm IsNot Nothing Then
            If Parm.TipoValor <> eTiposValorParametro.Bit Then
                Throw New ApplicationException(String.Format("O parametro tipo {0} não é bit.", Tipo.ToString()))
            End If
            Return Parm.ValorBit
        Else
            Return Nothing
        End If

    End Function

    Public Shared Function CacheValorInt(ByVal Tipo As eParametros, Optional ByVal CodCentral As Integer? = Nothing) As Integer?

        ' No TipoValor check is made, so the integer slot is returned from whatever row matches.
        Dim Parm As BOParametro = BOParametro.CacheParametro(Tipo, CodCentral)
        If Parm IsNot Nothing Then
            Return Parm.ValorInt
        Else
            Return Nothing
        End If

    End Function

    Public Shared Function CacheValorString(ByVal Tipo As eParametros, ByVal CodCentral As Integer?) As String

        Dim Parm As BOParametro = BOParametro.CacheParametro(Tipo, CodCentral)
        If Parm IsNot Nothing Then
            ' Four value types are accepted as text, and whichever of them matched, the value is
            ' read from ValorString. A missing row gives String.Empty rather than Nothing.
            If Parm.TipoValor <> eTiposValorParametro.Texto AndAlso Parm.TipoValor <> eTiposValorParametro.TextoLongo AndAlso Parm.TipoValor <> eTiposValorParametro.Procurador AndAlso Parm.TipoValor <> eTiposValorParametro.ListaCodigos Then
                Throw New ApplicationException(String.Format("O parametro tipo {0} não é string.", Tipo.ToString()))
            End If
            Return Parm.ValorString
        Else
            Return String.Empty
        End If

    End Function

    Public Shared Function CacheValorData(ByVal Tipo As eParametros, ByVal CodCentral As Integer?) As Date?

        Dim Parm As BOParametro = BOParametro.CacheParametro(Tipo, CodCentral)
        If Parm IsNot Nothing Then
            ' A wrong type throws, and a missing row returns Nothing.
            If Parm.TipoValor <> eTiposValorParametro.Data Then
                Throw New ApplicationException(String.Format("O parametro tipo {0} não é data.", Tipo.ToString()))
            End If
            Return Parm.ValorDate
        Else
            Return Nothing
        End If

    End Function

    Public Shared Function CacheValorMapaCanetaPincel(ByVal Tipo As eParametros, ByVal CodCentral As Integer?) As MapaCanetaPincel

        Dim Parm As BOParametro = BOParametro.CacheParametro(Tipo, CodCentral)
        If Parm IsNot Nothing Then
            ' Throws on a wrong type, but returns Nothing both for a missing row and for a blank
            ' ValorString. Otherwise the string is handed to the MapaCanetaPincel constructor.
            If Parm.TipoValor <> eTiposValorParametro.MapaCanetaPincel Then
                Throw New ApplicationException(String.Format("O parametro tipo {0} não é caneta/pincel.", Tipo.ToString()))
            End If
            If Not String.IsNullOrWhiteSpace(Parm.ValorString) Then
                Return New MapaCanetaPincel(Parm.ValorString)
            End If
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty list, when the row is missing or its ValorString is empty.
    ''' Otherwise the value is split on commas and each piece is parsed. "10, 20,30" gives 10, 20
    ''' and 30, because Integer.Parse accepts surrounding spaces, but an empty piece from "10,,20"
    ''' or from a trailing comma makes Integer.Parse throw. No TipoValor check is made.
    ''' </summary>
    Public Shared Function CacheListaCodEventos(ByVal Tipo As eParametros, ByVal CodCentral As Integer?) As List(Of Integer)
        Dim lista As List(Of Integer) = Nothing
        Dim Parm As BOParametro = BOParametro.CacheParametro(Tipo, CodCentral)
        If Parm IsNot Nothing AndAlso (Not String.IsNullOrEmpty(Parm.ValorString)) Then
            lista = New List(Of Integer)
            Dim A() As String = Parm.ValorString.Split(","c)
            For Each B As String In A
                lista.Add(Integer.Parse(B))
            Next
        End If

        Return lista
    End Function
    ''' <summary>
    ''' Checks whether a service code appears in a list separated by semicolons, commas or both.
    ''' Comparing the Integer with each String piece makes Visual Basic convert the piece to a
    ''' number, so "3;7,12" with 7 returns True, and the loop stops at the first hit. An empty or
    ''' Nothing list returns False without splitting, because Nothing compares equal to
    ''' String.Empty.
    ''' </summary>
    Public Shared Function RecepcaoComRegulacao(ByVal RecepcaoComRegulacaoServicos As String, ByVal CodServicoApoio As Integer) As Boolean
        Dim CodServico() As String
        Dim ServicoEncontrado As Boolean = False

        If RecepcaoComRegulacaoServicos <> String.Empty Then
            CodServico = RecepcaoComRegulacaoServicos.Replace(";", ",").Split(","c)

            For i As Integer = 0 To CodServico.Length - 1
                If CodServicoApoio = CodServico(i) Then
                    ServicoEncontrado = True
                    Exit For
                End If
            Next
        End If

        Return ServicoEncontrado
    End Function

#End Region

#End Region

#End Region


End Class
