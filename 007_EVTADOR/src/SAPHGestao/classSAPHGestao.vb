' Business objects for device access management, with all storage delegated to the matching
' DBSAPHGestao* classes. Log entries keep their details as a JSON string, are validated before
' insert, and are moved in batches from the production database into per-year data warehouse
' tables. Access records point to an authorization record, and that record's situation decides
' whether a device is pending, authorized or denied. Authorizing or denying a device saves the
' authorization and the access record in one production transaction. The remaining classes turn a
' situation into text and colour, or hold rows loaded through their DB classes.
Namespace SAPHGestao
    ''' <summary>
    ''' One log entry. The CurrentDB value travels with the object into the DBSAPHGestaoLog calls,
    ''' and MigraLogs changes it between the insert and the remove.
    ''' </summary>
    <Serializable()>
    Public Class BOSAPHGestaoLog
        ''' <summary>
        ''' Name/value pair stored in the log's detail list; the parameterless constructor lets the
        ''' JSON deserializer in DetalhesStr create instances.
        ''' </summary>
        Public Class DetalheLog
            Public Property name As String
            Public Property value As String

            Public Sub New()

            End Sub

            Public Sub New(name As String, value As String)
                Me.name = name
                Me.value = value
            End Sub

        End Class

        ''' <summary>
        ''' Starts at Producao; MigraLogs switches it to DataWarehouse before inserting and back to
        ''' Producao before removing the same object.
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

        Protected Friend _CodGestaoLog As Integer?
        Public Property CodGestaoLog As Integer?
            Get
                Return _CodGestaoLog
            End Get
            Set(ByVal value As Integer?)
                _CodGestaoLog = value
            End Set
        End Property

        Protected Friend _CodUsuario As Int32?
        Public Property CodUsuario As Int32?
            Get
                Return _CodUsuario
            End Get
            Set(ByVal value As Int32?)
                _CodUsuario = value
            End Set
        End Property

        ''' <summary>
        ''' Starts as an empty list. The DetalhesStr setter reads _Detalhes.GetType, so the list
        ''' must not be Nothing when that setter runs.
        ''' </summary>
        Protected Friend _Detalhes As New List(Of DetalheLog)
        Public Property Detalhes As List(Of DetalheLog)
            Get
                Return _Detalhes
            End Get
            Set(ByVal value As List(Of DetalheLog))
                _Detalhes = value
            End Set
        End Property

        ''' <summary>
        ''' Exposes the detail list as JSON using the declared property names, e.g. one pair
        ''' ("Campo","X") becomes [{"name":"Campo","value":"X"}]; setting it replaces the whole list
        ''' rather than merging.
        ''' </summary>
        Public Property DetalhesStr As String
            Get
                Return Newtonsoft.Json.JsonConvert.SerializeObject(_Detalhes)
            End Get
            Set(ByVal value As String)
                _Detalhes = Newtonsoft.Json.JsonConvert.DeserializeObject(value, _Detalhes.GetType)
            End Set
        End Property

        Protected Friend _Login As String
        ''' <summary>
        ''' Batch size: each MigraLogs run loads at most this many production logs.
        ''' </summary>
        Const MAX_REGISTROS_MIGRADOS As Integer = 100
        Public Property Login As String
            Get
                Return _Login
            End Get
            Set(ByVal value As String)
                ' Nothing is accepted; a 100-character login is stored, and a 101-character one
                ' throws without changing the field.
                If value IsNot Nothing AndAlso value.Length > 100 Then
                    Throw New ApplicationException("O campo Login do log não pode ultrapassar 100 posições.")
                Else
                    _Login = value
                End If
            End Set
        End Property

        Protected Friend _Instalacao As String
        Public Property Instalacao As String
            Get
                Return _Instalacao
            End Get
            Set(ByVal value As String)
                ' Same rule as Login but with a 200-character limit; Nothing is accepted.
                If value IsNot Nothing AndAlso value.Length > 200 Then
                    Throw New ApplicationException("O campo Instalação do log não pode ultrapassar 200 posições.")
                Else
                    _Instalacao = value
                End If
            End Set
        End Property

        Protected Friend _Datahora As DateTime?
        Public Property Datahora As DateTime?
            Get
                Return _Datahora
            End Get
            Set(ByVal value As Date?)
                _Datahora = value
            End Set
        End Property

        ''' <summary>
        ''' Stored as a plain Integer? while the property exposes the enum. Assigning Nothing to
        ''' Operacao throws because the setter reads value.Value, so ZeraObjeto clears the field
        ''' directly.
        ''' </summary>
        Protected Friend _Operacao As Integer?
        Public Property Operacao As eOperacoesGestao?
            Get
                Return _Operacao
            End Get
            Set(ByVal value As eOperacoesGestao?)
                _Operacao = value.Value
            End Set
        End Property

        ''' <summary>
        ''' Empty string when no operation is set; otherwise the text comes from
        ''' BOSAPHGestaoOperacoes.Valor2Texto.
        ''' </summary>
        Public ReadOnly Property OperacaoStr As String
            Get
                If _Operacao.HasValue Then
                    Return BOSAPHGestaoOperacoes.Valor2Texto(_Operacao)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        ''' <summary>
        ''' Resets every data field, with strings set to empty rather than Nothing. CurrentDB is
        ''' left as it was.
        ''' </summary>
        Protected Sub ZeraObjeto()
            _CodGestaoLog = Nothing
            _CodUsuario = Nothing
            _Detalhes = New List(Of DetalheLog)
            _Login = String.Empty
            _Instalacao = String.Empty
            _Datahora = Nothing
            _Operacao = Nothing
        End Sub

        ''' <summary>
        ''' Ano is passed unchanged to the DB layer, with 0 when omitted; the Boolean result comes
        ''' from DBSAPHGestaoLog.Carrega.
        ''' </summary>
        Public Function Carrega(ByVal CodGestaoLog As Int32, Optional ByVal Ano As Integer = 0, Optional ByVal Trans As Object = Nothing) As Boolean
            Return DBSAPHGestaoLog.Carrega(Me, CodGestaoLog, Ano, Trans)
        End Function

        ''' <summary>
        ''' Data warehouse queries must give at least one time bound, and when both bounds are given
        ''' they must fall in the same year. For example, a start in one year and an end in the next
        ''' gives different years, so the call throws. Production queries pass straight through, and
        ''' Filtro may then be Nothing, as MigraLogs relies on.
        ''' </summary>
        Public Shared Function CarregaArray(ByVal Filtro As FiltroSAPHGestaoLog, ByVal MaxReg As Int32, ByVal Database As eDatabases, Optional ByVal Trans As Object = Nothing) As BOSAPHGestaoLog()
            If Database = eDatabases.DataWarehouse Then
                ' And binds tighter than OrElse, so this throws when there is no filter or when
                ' both bounds are missing; a filter with only one bound passes.
                If Filtro Is Nothing OrElse Not Filtro.DatahoraI.HasValue And Not Filtro.DatahoraF.HasValue Then
                    Throw New ApplicationException("A consulta de logs precisa de um filtro de tempo.")
                End If
                Dim anoinicio As Integer? = Filtro.DatahoraI?.Year
                Dim anofim As Integer? = Filtro.DatahoraF?.Year
                ' mudaAno is Nothing when only one bound is present, and If treats a Nothing
                ' Boolean? as False, so single-bound queries are allowed.
                Dim mudaAno As Boolean? = If(anoinicio.HasValue And anofim.HasValue, anoinicio.GetValueOrDefault <> anofim.GetValueOrDefault, Nothing)
                If mudaAno Then
                    Throw New ApplicationException("A consulta de logs não pode incluir dados de anos diferentes.")
                End If
            End If

            Return DBSAPHGestaoLog.CarregaArray(Filtro, MaxReg, Database, Trans)
        End Function

        ''' <summary>
        ''' Datahora, Operacao and a non-blank Instalacao are required, checked in that order, so
        ''' the first missing field decides the message; Login, CodUsuario and the details may be
        ''' empty.
        ''' </summary>
        Public Sub Insere(Optional ByVal Trans As Object = Nothing)
            If Not _Datahora.HasValue Then
                Throw New ApplicationException("Datahora: Campo obrigatório não preenchido.")
            End If
            If Not _Operacao.HasValue Then
                Throw New ApplicationException("Operação: Campo obrigatório não preenchido.")
            End If
            If String.IsNullOrWhiteSpace(_Instalacao) Then
                Throw New ApplicationException("Instalacao: Campo obrigatório não preenchido.")
            End If
            DBSAPHGestaoLog.Insere(Me, Trans)
        End Sub

        ''' <summary>
        ''' No validation; the DB layer decides what is removed from the record's state and
        ''' CurrentDB.
        ''' </summary>
        Public Sub Remove(Optional ByVal Trans As Object = Nothing)
            DBSAPHGestaoLog.Remove(Me, Trans)
        End Sub


        ''' <summary>
        ''' The Static list lives for the whole process and is shared by every call, so
        ''' VerificaTabela runs once per year. If it throws, the year is not added and the check
        ''' runs again on the next call.
        ''' </summary>
        Public Shared Sub ConfereTabela(ano As Integer)
            Static vanosConferidos As New List(Of Integer)
            If Not vanosConferidos.Contains(ano) Then
                DBSAPHGestaoLog.VerificaTabela(ano)
                vanosConferidos.Add(ano)
            End If
        End Sub

        ''' <summary>
        ''' Moves up to MAX_REGISTROS_MIGRADOS production logs into the data warehouse, one log at a
        ''' time. Each log gets its own pair of transactions, so a failure rolls back only that log,
        ''' is written to the event log, and the loop continues. Polling mestre.Parar between logs
        ''' lets the caller stop the batch early.
        ''' </summary>
        Public Shared Sub MigraLogs(mestre As IInterromper)
            Dim trans As Object = Nothing
            Dim transDW As Object = Nothing
            Try
                ' Passing Nothing as the filter is allowed only because the source is Producao;
                ' the data warehouse path would demand a time filter.
                For Each Log As BOSAPHGestaoLog In CarregaArray(Nothing, MAX_REGISTROS_MIGRADOS, eDatabases.Producao)
                    If mestre.Parar Then
                        Exit For
                    End If
                    ' The warehouse table for the log's year is checked first. A log with no
                    ' Datahora throws here, outside the per-log Try, so the exception reaches the
                    ' outer handler.
                    ConfereTabela(Log.Datahora.Value.Year)
                    Try
                        trans = DBControl.CriaTransacao(eDatabases.Producao)
                        transDW = DBControl.CriaTransacao(eDatabases.DataWarehouse)
                        ' A duplicate-insert error, identified by its message containing
                        ' WErroJaCadastradoM, is ignored, so a log that is already in the
                        ' warehouse is still removed from production.
                        Try
                            Log.CurrentDB = eDatabases.DataWarehouse
                            Log.Insere(transDW)
                        Catch aex As ApplicationException
                            If Not aex.Message.Contains("WErroJaCadastradoM") Then
                                Throw
                            End If
                        End Try
                        Log.CurrentDB = eDatabases.Producao
                        Log.Remove(trans)
                        ' The warehouse transaction is committed first and the production one
                        ' second.
                        DBControl.FinalizaTransacao(transDW, True)
                        DBControl.FinalizaTransacao(trans, True)
                    Catch ex As Exception
                        BOUtil.EventMsg($"BOSAPHGestaoLog.MigraLogs: {ex.ToString()}",
                                        EventLogEntryType.Error,
                                        BOUtil.eEventID.Indefinido)
                        ' Both transactions are rolled back, so the log stays in production and a
                        ' later run tries it again.
                        DBControl.FinalizaTransacao(trans, False)
                        DBControl.FinalizaTransacao(transDW, False)
                    End Try
                Next
            Catch ex As Exception
                ' Only an exception with exactly this message is swallowed; any other exception
                ' from loading or from a Datahora failure propagates.
                If ex.Message <> "Sem informações para este período!" Then
                    Throw
                End If
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Access record for one user on one installation, linked by CodGestaoAutorizacao to the
    ''' authorization that decides the device's situation.
    ''' </summary>
    <Serializable()>
    Public Class BOSAPHGestaoAcesso

        Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
        Public Property CurrentDB As eDatabases
            Get
                Return _DefaultDB
            End Get
            Set(ByVal value As eDatabases)
                _DefaultDB = value
            End Set
        End Property

        Protected Friend _CodGestaoAcesso As Integer?
        Public Property CodGestaoAcesso As Integer?
            Get
                Return _CodGestaoAcesso
            End Get
            Set(ByVal value As Integer?)
                _CodGestaoAcesso = value
            End Set
        End Property

        Protected Friend _CodGestaoAutorizacao As Integer?
        Public Property CodGestaoAutorizacao As Integer?
            Get
                Return _CodGestaoAutorizacao
            End Get
            Set(ByVal value As Integer?)
                _CodGestaoAutorizacao = value
            End Set
        End Property

        ''' <summary>
        ''' Cached authorization object behind GestaoAutorizacao; it is kept in step with
        ''' _CodGestaoAutorizacao on each read.
        ''' </summary>
        Protected Friend _refCodGestaoAutorizacao As BOSAPHGestaoAutorizacao
        ''' <summary>
        ''' Reloads the cached authorization when there is no cache, when either key is unset, or
        ''' when the keys differ. For example, if the cached key is 5 and CodGestaoAutorizacao
        ''' becomes 7, the same instance reloads with 7. With no key set, the property returns a
        ''' fresh empty object.
        ''' </summary>
        Public ReadOnly Property GestaoAutorizacao As BOSAPHGestaoAutorizacao
            Get
                Dim carrego As Boolean = False
                If _refCodGestaoAutorizacao Is Nothing Then
                    _refCodGestaoAutorizacao = New BOSAPHGestaoAutorizacao
                    carrego = True
                End If
                If Not carrego And Not _CodGestaoAutorizacao.HasValue Then
                    carrego = True
                End If
                If Not carrego And Not _refCodGestaoAutorizacao.CodGestaoAutorizacao.HasValue Then
                    carrego = True
                End If
                ' Reached with carrego False only when both keys have values, so the .Value reads
                ' cannot throw.
                If Not carrego AndAlso _refCodGestaoAutorizacao.CodGestaoAutorizacao.Value <> _CodGestaoAutorizacao.Value Then
                    carrego = True
                End If
                If carrego Then
                    If Not _CodGestaoAutorizacao.HasValue Then
                        _refCodGestaoAutorizacao = New BOSAPHGestaoAutorizacao
                    Else
                        _refCodGestaoAutorizacao.Carrega(_CodGestaoAutorizacao.Value)
                    End If
                End If
                Return _refCodGestaoAutorizacao
            End Get
        End Property

        Protected Friend _CodUsuario As Integer?
        Public Property CodUsuario As Integer?
            Get
                Return _CodUsuario
            End Get
            Set(ByVal value As Integer?)
                _CodUsuario = value
            End Set
        End Property

        Protected Friend _FCMRegistration As String
        Public Property FCMRegistration As String
            Get
                Return _FCMRegistration
            End Get
            Set(ByVal value As String)
                _FCMRegistration = value
            End Set
        End Property

        Protected Friend _Identificador As String
        Public Property Identificador As String
            Get
                Return _Identificador
            End Get
            Set(ByVal value As String)
                _Identificador = value
            End Set
        End Property

        Protected Friend _Instalacao As String
        Public Property Instalacao As String
            Get
                Return _Instalacao
            End Get
            Set(ByVal value As String)
                _Instalacao = value
            End Set
        End Property

        Protected Friend _UltimoLogin As DateTime?
        Public Property UltimoLogin As DateTime?
            Get
                Return _UltimoLogin
            End Get
            Set(ByVal value As Date?)
                _UltimoLogin = value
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

        ''' <summary>
        ''' Pendente when no authorization is linked. Otherwise the authorization's situation is
        ''' used, and an unset situation gives GetValueOrDefault's 0, which is also Pendente.
        ''' </summary>
        Public ReadOnly Property Situacao As BOSAPHGestaoDispositivoSituacoes.eDispositivoSituacao
            Get
                If CodGestaoAutorizacao.HasValue Then
                    Return GestaoAutorizacao.Situacao.GetValueOrDefault
                Else
                    Return BOSAPHGestaoDispositivoSituacoes.eDispositivoSituacao.Pendente
                End If
            End Get
        End Property

        ''' <summary>
        ''' Also drops the cached authorization so the next GestaoAutorizacao read rebuilds it.
        ''' </summary>
        Protected Sub ZeraObjeto()
            _CodGestaoAcesso = Nothing
            _CodGestaoAutorizacao = Nothing
            _refCodGestaoAutorizacao = Nothing
            _CodUsuario = Nothing
            _FCMRegistration = String.Empty
            _Identificador = String.Empty
            _Instalacao = String.Empty
            _UltimoLogin = Nothing
            _Tstamp = Nothing
        End Sub

        Public Function Carrega(ByVal CodGestaoAcesso As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
            Return DBSAPHGestaoAcesso.Carrega(Me, CodGestaoAcesso, Trans)
        End Function

        ''' <summary>
        ''' Loads by the user and installation pair instead of by the record key.
        ''' </summary>
        Public Function CarregaAK1(ByVal CodUsuario As Int32, ByVal Instalacao As String, Optional ByVal Trans As Object = Nothing) As Boolean
            Return DBSAPHGestaoAcesso.CarregaAK1(Me, CodUsuario, Instalacao, Trans)
        End Function

        Public Shared Function CarregaArray(ByVal Filtro As FiltroSAPHGestaoAcesso, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As BOSAPHGestaoAcesso()
            Return DBSAPHGestaoAcesso.CarregaArray(Filtro, nMaxReg, Trans)
        End Function

        ''' <summary>
        ''' Requires the user and a non-blank installation before delegating to
        ''' DBSAPHGestaoAcesso.Salva.
        ''' </summary>
        Public Sub Salva(Optional ByVal Trans As Object = Nothing)
            If Not _CodUsuario.HasValue Then
                Throw New ApplicationException("Usuário: Campo obrigatório não preenchido.")
            End If
            If String.IsNullOrWhiteSpace(_Instalacao) Then
                Throw New ApplicationException("Instalacao: Campo obrigatório não preenchido.")
            End If
            DBSAPHGestaoAcesso.Salva(Me, Trans)
        End Sub

        Public Sub Remove(Optional ByVal Trans As Object = Nothing)
            DBSAPHGestaoAcesso.Remove(Me, Trans)
        End Sub

        ''' <summary>
        ''' Needs either a negative CodUsuario on the acting user or the
        ''' SAPHGestaoAutorizarDispositivos right, and refuses a change to the situation the device
        ''' already has. A linked authorization that is Pendente or Autorizado is updated in place,
        ''' while a Negado one is left alone and a new authorization is created. For example,
        ''' denying an authorized device rewrites its current authorization, but authorizing a
        ''' denied device creates a new one.
        ''' </summary>
        Private Sub CriaAutorizarDispositivo(Usuario As BOUsuario, Autorizar As Boolean)
            Dim trans As Object = Nothing
            Dim Situacao As BOSAPHGestaoDispositivoSituacoes.eDispositivoSituacao
            If Autorizar Then
                Situacao = BOSAPHGestaoDispositivoSituacoes.eDispositivoSituacao.Autorizado
            Else
                Situacao = BOSAPHGestaoDispositivoSituacoes.eDispositivoSituacao.Negado
            End If
            If (Usuario.CodUsuario < 0 OrElse Usuario.PossuiDireito(eDireitos.SAPHGestaoAutorizarDispositivos)) Then
                If Me.Situacao = Situacao Then
                    Throw New ApplicationException("Dispositivo já se encontra na situação desejada!")
                Else
                    ' Kept so that a failure can restore the in-memory key to the value it had
                    ' before the transaction.
                    Dim codAutorizacaoAnterior As Integer? = Me.CodGestaoAutorizacao
                    Try
                        trans = DBControl.CriaTransacao(eDatabases.Producao)
                        Dim Aut As BOSAPHGestaoAutorizacao = Nothing
                        ' One timestamp taken through the transaction is used for both the
                        ' creation and the authorization time.
                        Dim DH = BOMisc.DataHoraAtual(trans)
                        If Me.CodGestaoAutorizacao IsNot Nothing Then
                            Aut = New BOSAPHGestaoAutorizacao
                            If Not Aut.Carrega(Me.CodGestaoAutorizacao, trans) Then
                                Throw New ApplicationException("Não foi possível carregar a autorização. Por favor tente novamente.")
                            End If
                            If Aut.Situacao = BOSAPHGestaoDispositivoSituacoes.eDispositivoSituacao.Negado Then
                                ' Clearing the key makes the next block build a new authorization
                                ' instead of reusing the denied one.
                                Me.CodGestaoAutorizacao = Nothing
                            End If
                        End If
                        If Me.CodGestaoAutorizacao Is Nothing Then
                            Aut = New BOSAPHGestaoAutorizacao With {
                                .CodUsuario = Me.CodUsuario, .Datahora = DH, .Instalacao = Me.Instalacao
                            }
                        End If
                        Aut.CodUsuarioAutorizador = Usuario.CodUsuario
                        Aut.DatahoraAutorizacao = DH
                        Aut.Situacao = Situacao
                        ' Records the machine name and the running application's product name and
                        ' version.
                        Aut.DetalhesAutorizacao = $"{My.Computer.Name} - {My.Application.Info.ProductName} {My.Application.Info.Version}"
                        Aut.Salva(trans)
                        ' Copies Aut's key after it is saved so the access record links to
                        ' whichever authorization was just written, and then both records commit
                        ' together.
                        Me.CodGestaoAutorizacao = Aut.CodGestaoAutorizacao
                        Me.Salva(trans)
                        DBControl.FinalizaTransacao(trans, True)
                    Catch ex As Exception
                        ' The rollback runs only if the transaction was created, and the earlier
                        ' key is restored before the exception is rethrown.
                        If trans IsNot Nothing Then DBControl.FinalizaTransacao(trans, False)
                        Me.CodGestaoAutorizacao = codAutorizacaoAnterior
                        Throw
                    End Try
                End If
            Else
                Throw New ApplicationException("Sem permissão para executar esta operação!")
            End If
        End Sub

        Public Sub AutorizarDispositivo(Usuario As BOUsuario)
            CriaAutorizarDispositivo(Usuario, True)
        End Sub
        Public Sub NegarDispositivo(Usuario As BOUsuario)
            CriaAutorizarDispositivo(Usuario, False)
        End Sub

        ''' <summary>
        ''' Delegates entirely to DBSAPHGestaoAcesso with both arguments unchanged.
        ''' </summary>
        Public Shared Sub DeslogaTodosDispositivosUsuario(CodUsuario As Integer, DispositivoPreservado As String)
            DBSAPHGestaoAcesso.DeslogaTodosDispositivosUsuario(CodUsuario, DispositivoPreservado)
        End Sub
    End Class

    ''' <summary>
    ''' Wraps one device situation with its display text, colour and an authorized test.
    ''' </summary>
    Public Class BOSAPHGestaoDispositivoSituacoes

        ''' <summary>
        ''' Pendente is 0, which is the value GetValueOrDefault yields when a situation is unset.
        ''' </summary>
        Public Enum eDispositivoSituacao
            Pendente = 0
            Autorizado = 1
            Negado = 2
        End Enum

        Private _Situacao As eDispositivoSituacao
        Public Sub New(situacao As eDispositivoSituacao)
            Me.Situacao = situacao
        End Sub

        Public Property Situacao As eDispositivoSituacao
            Get
                Return _Situacao
            End Get
            Set(ByVal value As eDispositivoSituacao)
                _Situacao = value
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return Valor2String(Situacao)
        End Function

        ''' <summary>
        ''' Looks up localized text by key; a value outside the three members, such as one cast from
        ''' 3, gives an empty string.
        ''' </summary>
        Public Shared Function Valor2String(valor As eDispositivoSituacao) As String
            Select Case valor
                Case eDispositivoSituacao.Pendente
                    Return TeldeRex.ML.Valor("wGestaoDispositivoPendente")
                Case eDispositivoSituacao.Autorizado
                    Return TeldeRex.ML.Valor("wGestaoDispositivoAutorizacao")
                Case eDispositivoSituacao.Negado
                    Return TeldeRex.ML.Valor("wGestaoDispositivoNegado")
                Case Else
                    Return String.Empty
            End Select
        End Function

        ''' <summary>
        ''' Values outside the three members fall back to black, the same as Pendente.
        ''' </summary>
        Public Function Cor() As Drawing.Color
            Select Case Situacao
                Case eDispositivoSituacao.Pendente
                    Return Drawing.Color.Black
                Case eDispositivoSituacao.Autorizado
                    Return Drawing.Color.Green
                Case eDispositivoSituacao.Negado
                    Return Drawing.Color.Red
                Case Else
                    Return Drawing.Color.Black
            End Select
        End Function

        Public Function Autorizado() As Boolean
            Return Situacao = eDispositivoSituacao.Autorizado
        End Function

    End Class

    ''' <summary>
    ''' Plain data holder; rows come from DBSAPHGestaoCodigoAcionamento filtered by a
    ''' FiltroAndamento.
    ''' </summary>
    Public Class BOSAPHGestaoCodigoAcionamento
        Public Property Equipe As String
        Public Property CodChamado As Integer?
        Public Property CodigoAcionamento As Integer?

        Public Sub New()
        End Sub

        Public Shared Function CarregaList(filtro As FiltroAndamento) As List(Of BOSAPHGestaoCodigoAcionamento)
            Return DBSAPHGestaoCodigoAcionamento.CarregaList(filtro)
        End Function
    End Class
    Public Class BOSAPHGestaoEquipe

        Public Sub New()
        End Sub

        Public Property CodEquipe As Integer?
        Public Property CodTipoEquipe As Integer?
        Public Property Nome As String
        Public Property Situacao As String
        Public Property TipoEquipe As String
        Public Property Evento As SAPHPBO.Enumeradores.eEventos
        Public Property GPSID As String
        Public Property GPSIDVeiculo As String

        ''' <summary>
        ''' Reads from Producao unless another database is passed; all loading is done by
        ''' DBSAPHGestaoEquipe.
        ''' </summary>
        Public Shared Function CarregaList(filtro As FiltroSAPHGestaoEquipe, Optional database As eDatabases = eDatabases.Producao) As List(Of BOSAPHGestaoEquipe)
            Return DBSAPHGestaoEquipe.CarregaList(filtro, database)
        End Function
    End Class
End Namespace
