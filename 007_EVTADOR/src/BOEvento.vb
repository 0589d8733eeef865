' Stores one team event (evento) with its team, user and decision ids, and creates new events
' through the nested FabricaDeEventos. BOEvento keeps nullable fields for each stored value, loads
' the linked BODecisao, BOEquipe and BOUsuario on demand, and hands persistence and queries to the
' Shared methods of DBEvento. Each FabricaDeEventos entry method stores its arguments in fields
' and calls Processa, which runs a fixed chain inside one transaction: load context, build and
' validate the event, derive its description and decision timings, save it, then update the team,
' chamado, andamento and follow-up events. Follow-up events are created by new factories that
' receive the same transaction and Notifiers list, so they commit together, and only the outermost
' factory sends notifications. Instance methods such as EncerraChamado, AvaliaAgendamento and
' RegistrarIntegrantes are called by the factory on the team's previous event object.
Imports System.Text
Imports TeldeRex
Imports SAPHPBO
Imports SAPHPBO.Enumeradores

''' <summary>
''' Holds one event row. The Protected Friend fields are read and written directly by code in the
''' same assembly (for example DBEvento.Carrega receives Me), so the property setters, including the
''' Descricao truncation, are not the only way values arrive.
''' </summary>
Public Class BOEvento
    Implements IComparable

    Const NUMERO_MAXIXMO_DE_TENTATIVAS_DE_CARGA_DE_EVENTO_DIFERENTE_DO_SELECIONADO = 5

    ''' <summary>
    ''' Database selector copied into each related object that the lazy properties create; the
    ''' Shared query methods take their own UseDB argument and ignore it.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Protected Friend _CodDecisao As Integer?
    ''' <summary>
    ''' Cached related object for _CodDecisao. The Decisao getter compares its id with _CodDecisao
    ''' and reloads when they differ, and Carrega and ZeraObjeto drop it, so it never has to be kept
    ''' in step by hand.
    ''' </summary>
    Protected Friend _refCodDecisao As BODecisao
    Protected Friend _CodEquipe As Integer?
    Protected Friend _refCodEquipe As BOEquipe
    Protected Friend _CodEvento As Integer?
    Protected Friend _CodUsuario As Integer?
    Protected Friend _refCodUsuario As BOUsuario
    Protected Friend _Combustivel As Single?
    ''' <summary>
    ''' Set by the factory to the server time when an event is created with Confirmado = True, not
    ''' to the device time.
    ''' </summary>
    Protected Friend _Confirmado As Date?
    ''' <summary>
    ''' Event time used for ordering and timing; for smartphone events the factory clamps a future
    ''' device time to the server time before storing it.
    ''' </summary>
    Protected Friend _Datahora As Date?
    Protected Friend _Descricao As String
    Protected Friend _ErroRecebido As Integer?
    Protected Friend _Evento As Integer?
    Protected Friend _Odometro As Integer?
    ''' <summary>
    ''' Required by Remove together with CodEvento, and the only key compared by CompareTo.
    ''' </summary>
    Protected Friend _Tstamp As Integer?
    Protected Friend _OrigemEvento As Integer?
    Protected Friend _MetodoEnvioSmartphone As Integer?
    Protected Friend _SucessoEnvioSmartphone As Boolean?
    ''' <summary>
    ''' Server time at creation, written by the factory; BOEventoMaiorDataBanco orders by it.
    ''' </summary>
    Protected Friend _DatahoraBanco As Date?
    Protected Friend _DatahoraEnvioSmartphone As Date?
    Protected Friend _DatahoraRecebimentoSmartphone As Date?
    ''' <summary>
    ''' Snapshot of the team situation when the event was created (ForaDeAcao for F.A. occurrences).
    ''' MissaoFinalizada reads it to judge whether an Ocorrencia ended a mission.
    ''' </summary>
    Protected Friend _SituacaoEquipe As Integer?

    Public SaveAs As Boolean = False

    ''' <summary>
    ''' Changing the database here affects only related objects created or reloaded afterwards by
    ''' Decisao, Equipe and Usuario.
    ''' </summary>
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    Public Property CodDecisao() As Integer?
        Get
            Return _CodDecisao
        End Get
        Set(ByVal Value As Integer?)
            _CodDecisao = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the decision for _CodDecisao, loading it only when needed. A reload happens when no
    ''' object is cached, when either id is missing, or when the cached id differs; for example a
    ''' cache holding decision 5 after CodDecisao is set to 7 loads 7. With no _CodDecisao a blank
    ''' BODecisao is returned instead of Nothing.
    ''' </summary>
    Public ReadOnly Property Decisao() As BODecisao
        Get
            ' Each check below only runs its test when no earlier check already asked for a
            ' reload, so by the comparison further down both ids are known to have values.
            Dim Carrega As Boolean = False
            If _refCodDecisao Is Nothing Then
                _refCodDecisao = New BODecisao
                _refCodDecisao.CurrentDB = _DefaultDB
                Carrega = True
            End If
            If Not Carrega And Not _CodDecisao.HasValue Then
                Carrega = True
            End If
            If Not Carrega And Not _refCodDecisao.CodDecisao.HasValue Then
                Carrega = True
            End If
            If Not Carrega Then
                ' The .Value reads cannot fail here, because the two previous checks set Carrega
                ' whenever either id was missing.
                If _refCodDecisao.CodDecisao.Value <> _CodDecisao.Value Then Carrega = True
            End If
            If Carrega Then
                ' An empty id yields a fresh blank object, so callers can read properties without
                ' a Nothing test but get no data.
                If Not _CodDecisao.HasValue Then
                    _refCodDecisao = New BODecisao
                    _refCodDecisao.CurrentDB = _DefaultDB
                Else
                    _refCodDecisao.CurrentDB = _DefaultDB
                    ' The Boolean result of Carrega is not looked at; the object is returned in
                    ' whatever state the load leaves it.
                    _refCodDecisao.Carrega(_CodDecisao.Value, Nothing, Nothing)
                End If
            End If
            Return _refCodDecisao
        End Get
    End Property

    Public Property CodEquipe() As Integer?
        Get
            Return _CodEquipe
        End Get
        Set(ByVal Value As Integer?)
            _CodEquipe = Value
        End Set
    End Property

    ''' <summary>
    ''' Same reload rule as Decisao, keyed on CodEquipe; the team is loaded with
    ''' BOEquipe.Carrega(id, Nothing), outside any transaction.
    ''' </summary>
    Public ReadOnly Property Equipe() As BOEquipe
        Get
            Dim Carrega As Boolean = False
            If _refCodEquipe Is Nothing Then
                _refCodEquipe = New BOEquipe
                _refCodEquipe.CurrentDB = _DefaultDB
                Carrega = True
            End If
            If Not Carrega And Not _CodEquipe.HasValue Then
                Carrega = True
            End If
            If Not Carrega And Not _refCodEquipe.CodEquipe.HasValue Then
                Carrega = True
            End If
            If Not Carrega Then
                If _refCodEquipe.CodEquipe.Value <> _CodEquipe.Value Then Carrega = True
            End If
            If Carrega Then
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

    Public Property CodEvento() As Integer?
        Get
            Return _CodEvento
        End Get
        Set(ByVal Value As Integer?)
            _CodEvento = Value
        End Set
    End Property

    Public Property CodUsuario() As Integer?
        Get
            Return _CodUsuario
        End Get
        Set(ByVal Value As Integer?)
            _CodUsuario = Value
        End Set
    End Property

    ''' <summary>
    ''' Same reload rule as Decisao, keyed on CodUsuario and loaded outside any transaction.
    ''' </summary>
    Public ReadOnly Property Usuario() As BOUsuario
        Get
            Dim Carrega As Boolean = False
            If _refCodUsuario Is Nothing Then
                _refCodUsuario = New BOUsuario
                _refCodUsuario.CurrentDB = _DefaultDB
                Carrega = True
            End If
            If Not Carrega And Not _CodUsuario.HasValue Then
                Carrega = True
            End If
            If Not Carrega And Not _refCodUsuario.CodUsuario.HasValue Then
                Carrega = True
            End If
            If Not Carrega Then
                If _refCodUsuario.CodUsuario.Value <> _CodUsuario.Value Then Carrega = True
            End If
            If Carrega Then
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

    Public Property Combustivel() As Single?
        Get
            Return _Combustivel
        End Get
        Set(ByVal Value As Single?)
            _Combustivel = Value
        End Set
    End Property

    Public Property Confirmado() As Date?
        Get
            Return _Confirmado
        End Get
        Set(ByVal Value As Date?)
            _Confirmado = Value
        End Set
    End Property

    Public Property Datahora() As Date?
        Get
            Return _Datahora
        End Get
        Set(ByVal Value As Date?)
            _Datahora = Value
        End Set
    End Property

    Public Property Descricao() As String
        Get
            Return _Descricao
        End Get
        Set(ByVal Value As String)
            ' Values longer than 200 characters keep their first 195 and get "(...)" appended, so
            ' the stored text is exactly 200; a 250-character value ends as 195 + 5 = 200. The
            ' setter reads Value.Length, so it needs a non-Nothing string.
            If Value.Length > 200 Then
                _Descricao = String.Format("{0}(...)", Value.Substring(0, 195))
            Else
                _Descricao = Value
            End If
        End Set
    End Property

    Public Property ErroRecebido() As Integer?
        Get
            Return _ErroRecebido
        End Get
        Set(ByVal Value As Integer?)
            _ErroRecebido = Value
        End Set
    End Property

    Public Property Evento() As Integer?
        Get
            Return _Evento
        End Get
        Set(ByVal Value As Integer?)
            _Evento = Value
        End Set
    End Property

    ''' <summary>
    ''' Casts the raw event code to eEventos; reading it while Evento has no value raises
    ''' InvalidOperationException from Nullable.Value.
    ''' </summary>
    Public ReadOnly Property EnumEvento() As eEventos
        Get
            Return CType(_Evento.Value, eEventos)
        End Get
    End Property

    Public Property Odometro() As Integer?
        Get
            Return _Odometro
        End Get
        Set(ByVal Value As Integer?)
            _Odometro = Value
        End Set
    End Property

    Public Property Tstamp() As Integer?
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Integer?)
            _Tstamp = Value
        End Set
    End Property

    Public Property OrigemEvento() As Integer?
        Get
            Return _OrigemEvento
        End Get
        Set(ByVal Value As Integer?)
            _OrigemEvento = Value
        End Set
    End Property

    Public Property MetodoEnvioSmartphone() As Integer?
        Get
            Return _MetodoEnvioSmartphone
        End Get
        Set(ByVal Value As Integer?)
            _MetodoEnvioSmartphone = Value
        End Set
    End Property

    Public Property SucessoEnvioSmartphone() As Boolean?
        Get
            Return _SucessoEnvioSmartphone
        End Get
        Set(ByVal Value As Boolean?)
            _SucessoEnvioSmartphone = Value
        End Set
    End Property

    Public Property DatahoraBanco() As Date?
        Get
            Return _DatahoraBanco
        End Get
        Set(ByVal Value As Date?)
            _DatahoraBanco = Value
        End Set
    End Property

    Public Property DatahoraEnvioSmartphone() As Date?
        Get
            Return _DatahoraEnvioSmartphone
        End Get
        Set(ByVal Value As Date?)
            _DatahoraEnvioSmartphone = Value
        End Set
    End Property

    Public Property DatahoraRecebimentoSmartphone() As Date?
        Get
            Return _DatahoraRecebimentoSmartphone
        End Get
        Set(ByVal Value As Date?)
            _DatahoraRecebimentoSmartphone = Value
        End Set
    End Property

    Public Property SituacaoEquipe() As Integer?
        Get
            Return _SituacaoEquipe
        End Get
        Set(ByVal Value As Integer?)
            _SituacaoEquipe = Value
        End Set
    End Property

    ''' <summary>
    ''' Read-only alias of CodEvento.
    ''' </summary>
    Public ReadOnly Property Cod() As Integer?
        Get
            Return _CodEvento
        End Get
    End Property

    ''' <summary>
    ''' Clears every data field and all three cached related objects. Descricao becomes String.Empty
    ''' rather than Nothing, so the getter still returns a string; _DefaultDB and SaveAs are kept.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodDecisao = Nothing
        _refCodDecisao = Nothing
        _CodEquipe = Nothing
        _refCodEquipe = Nothing
        _CodEvento = Nothing
        _CodUsuario = Nothing
        _refCodUsuario = Nothing
        _Combustivel = Nothing
        _Confirmado = Nothing
        _Datahora = Nothing
        _Descricao = String.Empty
        _ErroRecebido = Nothing
        _Evento = Nothing
        _Odometro = Nothing
        _Tstamp = Nothing
        _OrigemEvento = Nothing
        _MetodoEnvioSmartphone = Nothing
        _SucessoEnvioSmartphone = Nothing
        _DatahoraBanco = Nothing
        _DatahoraEnvioSmartphone = Nothing
        _DatahoraRecebimentoSmartphone = Nothing
        _SituacaoEquipe = Nothing
    End Sub

    ''' <summary>
    ''' Fills Me from DBEvento for the given id and returns its success flag through the function
    ''' name. The cached related objects are dropped after the load so the lazy properties fetch the
    ''' records that match the new ids.
    ''' </summary>
    Public Function Carrega(ByVal CodEvento As Integer, Optional ByVal Trans As Object = Nothing, Optional ByVal oDatabase As eDatabases? = Nothing) As Boolean
        Carrega = DBEvento.Carrega(Me, CodEvento, Trans, oDatabase)
        _refCodDecisao = Nothing
        _refCodEquipe = Nothing
        _refCodUsuario = Nothing
    End Function

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' Salva refuses to reach DBEvento while CodEquipe, CodUsuario, Datahora or Evento is
        ' missing; each check throws ApplicationException before anything is written.
        If Not CodEquipe.HasValue Then Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEventosColCOD_EQUIPE")))
        If Not CodUsuario.HasValue Then Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEventosColCOD_USUARIO")))
        If Not Datahora.HasValue Then Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEventosColDATAHORA")))
        If Not Evento.HasValue Then Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEventosColEVENTO")))

        DBEvento.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Removal needs both the row id and its Tstamp; either one missing throws the same message
        ' and nothing is removed.
        If Not CodEvento.HasValue Then Throw New System.ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabEVENTOSSingular").ToLower))
        If Not Tstamp.HasValue Then Throw New System.ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabEVENTOSSingular").ToLower))
        DBEvento.Remove(Me, Trans)
    End Sub

    ''' <summary>
    ''' This and the following Shared loaders pass their arguments straight to DBEvento; nMaxReg 0
    ''' and UseDB Producao are the defaults.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroEvento, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOEvento()
        Return DBEvento.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function

    Public Shared Function CarregaArrayCodDecisao(ByVal Filtro As FiltroEvento, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Integer()
        Return DBEvento.CarregaArrayCodDecisao(Filtro, nMaxReg, Trans, UseDB)
    End Function

    Public Shared Function CarregaArrayCod(ByVal Filtro As FiltroEvento, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Integer()
        Return DBEvento.CarregaArrayCod(Filtro, nMaxReg, Trans, UseDB)
    End Function

    ''' <summary>
    ''' Fills Me with the first row DBEvento returns for the filter; the factory uses it to find the
    ''' earlier event of a timing pair.
    ''' </summary>
    Public Function CarregaPrimeiroResultado(ByVal f As FiltroEvento, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBEvento.CarregaPrimeiroResultado(Me, f, Trans)
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroEvento, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Return DBEvento.CarregaDT(Filtro, nMaxReg, Trans, UseDB)
    End Function

    Public Shared Function ConsultaEventos(ByVal Filtro As FiltroEvento, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Return DBEvento.ConsultaEventos(Filtro, nMaxReg, Trans, UseDB)
    End Function

    Public Shared Function ConsultaIndicadores(ByVal Status As Integer, ByVal Filtro As FiltroEquipe, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Return DBEvento.ConsultaIndicadores(Status, Filtro, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' Follows event, decision, patient and patient's CodChamado to a BOChamado. It returns Nothing
    ''' when the event has no decision, the patient has no chamado code, or the chamado fails to
    ''' load. chamado is declared As Object, so the Carrega call is resolved at run time.
    ''' </summary>
    Public Shared Function CarregaChamadoDoPaciente(ByVal oEvento As BOEvento, ByVal oTrans As Object) As BOChamado
        Dim chamado As Object = New BOChamado
        If oEvento.CodDecisao.HasValue Then
            If oEvento.Decisao.Paciente.CodChamado.HasValue Then
                If chamado.Carrega(oEvento.Decisao.Paciente.CodChamado.Value, oTrans) Then
                    Return chamado
                End If
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Verifica o usuário que está vinculado ao dispositivo e busca o dados do mesmo.
    ''' </summary>
    Public Shared Function SyncUsuarioAndroid(ByVal Login As String, ByVal Password As String) As Boolean

        ' Gives True only when login and password are both non-empty, the user is found by login,
        ' the password validates, the user is active and holds the SAPHMovelConfiguracoes right.
        ' An active user without that right leaves result at its default False.
        Dim oUsuario As New BOUsuario
        Dim result As Boolean

        If Login = String.Empty Or Password = String.Empty Then
            result = False
        ElseIf oUsuario.CarregaAK1(Login, Nothing) Then
            If oUsuario.ValidaSenha(Password) Then
                ' Ativo.Value throws when Ativo has no value; a loaded user is expected to carry
                ' it.
                If Not oUsuario.Ativo.Value Then
                    result = False
                ElseIf oUsuario.PossuiDireito(eDireitos.SAPHMovelConfiguracoes) Then
                    result = True
                End If
            Else
                result = False
            End If
        Else
            result = False
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns the server time from BOMisc.DataHoraAtual. GpsID is only written into the log text;
    ''' any exception is logged and Nothing is returned instead of being raised.
    ''' </summary>
    Public Shared Function SyncDataHoraServerSAPH(ByVal GpsID As String) As Date?
        Try
            Return BOMisc.DataHoraAtual(Nothing, Nothing)
        Catch ex As Exception
            BOUtil.EventMsg(String.Format("BOEvento.SyncDataHoraServerSAPH: Não foi possível informar a DataHora do server para Equipe:{0}. Detalhes: {1}", GpsID, ex.ToString), EventLogEntryType.Error, BOUtil.eEventID.Indefinido)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Confirms this event inside its own transaction: saves it, reloads its team, and saves the
    ''' team again only when the team's current event is this one. Any failure rolls back and
    ''' rethrows.
    ''' </summary>
    Public Sub ConfirmaEvento()
        Dim Trans As Object = Nothing
        Dim oEquipe As New BOEquipe
        Try
            Trans = DBControl.CriaTransacao(eDatabases.Producao)
            Me.Salva(Trans)

            If oEquipe.Carrega(Me.CodEquipe, Trans) Then
                'só atualizamos a última resposta se este for o mesmo, pois pode ter acontecido no mesmo segundo que outro
                If oEquipe.CodEvento.Value = Me.CodEvento.Value Then
                    oEquipe.CodEvento = Me.CodEvento
                    oEquipe.Salva(Trans)
                    ' Drops the cached team so the next Equipe read reloads the version just
                    ' saved.
                    _refCodEquipe = Nothing
                End If
            End If

            DBControl.FinalizaTransacao(Trans, True)
        Catch exc As Exception
            ' Rollback only happens when a transaction was created and still has a Connection; the
            ' exception is then raised again to the caller.
            If Not Trans Is Nothing Then
                If Not Trans.Connection Is Nothing Then DBControl.FinalizaTransacao(Trans, False)
            End If
            Throw exc
        End Try
    End Sub

    ''' <summary>
    ''' Tries to close the chamado this event's decision belongs to. Each non-cancelled patient of
    ''' the chamado handled by the decision's team is checked in turn. The first patient that needs
    ''' local regulation, has another team still in mission, or is still in cortesia ends the method
    ''' without closing anything. Patients that pass are marked EncerradoSemRegulacao, and after all
    ''' pass the chamado itself is closed.
    ''' </summary>
    Public Sub EncerraChamado(ByVal Trans As Object)
        Dim oChamado As New BOChamado
        Dim f As New FiltroPaciente
        Dim oDecisao As New BODecisao
        Dim oPaciente As New BOPaciente

        ' A missing CodDecisao becomes id 0, which fails to load and throws a message naming the
        ' event code.
        If Not oDecisao.Carrega(Me.CodDecisao.GetValueOrDefault(0), Trans, Nothing) Then Throw New ApplicationException(String.Format("Não foi possível carregar a decisão do evento {0}", Me.CodEvento.GetValueOrDefault(0)))
        If Not oPaciente.Carrega(oDecisao.CodPaciente, Trans) Then Throw New ApplicationException(String.Format("Não foi possível carregar o paciente da decisão do evento {0}", Me.CodEvento.GetValueOrDefault(0)))
        ' The Boolean from this load is not checked; the filter below uses whatever CodChamado the
        ' object holds.
        oChamado.Carrega(oPaciente.CodChamado, Trans, Nothing)

        f.CodChamado = oChamado.CodChamado
        f.CodEquipe = oDecisao.CodEquipe
        ' Cancelled patients are excluded from the scan, so they never block closing.
        f.SituacaoDiferente = eSituacaoPaciente.Cancelado

        Dim lPacienteChamado() As BOPaciente = BOPaciente.CarregaArray(f, 0, Trans, eDatabases.Producao)
        For Each p As BOPaciente In lPacienteChamado

            ' AndAlso binds tighter than Or, so the test reads: (motive OutrosEventos or
            ' ReguladoLocal, and not regulated locally) or (motive MudancaDestino and not
            ' regulated locally). A MudancaDestino chamado for which BODecisao.ReguladoLocalmente
            ' returns False therefore takes this branch.
            If (oChamado.Motivo.Value = eMotivo.OutrosEventos Or oChamado.Motivo.Value = eMotivo.ReguladoLocal) AndAlso Not BODecisao.ReguladoLocalmente(oChamado.CodChamado, p.CodPaciente, Trans) Or oChamado.Motivo.Value = eMotivo.MudancaDestino AndAlso Not BODecisao.ReguladoLocalmente(oChamado.CodChamado, p.CodPaciente, Trans) Then

                ' The chamado goes back to Aguardando and its andamento is rewritten with this
                ' patient's data; Exit Sub then leaves all later patients and the chamado closure
                ' untouched.
                oChamado.Situacao = eSituacaoChamado.Aguardando
                oChamado.Salva(Trans)

                Dim oAndamento2 As New BOAndamento
                oAndamento2.CarregaAK1(oChamado.CodChamado, Trans)
                oAndamento2.Situacao = oChamado.Situacao
                'No chamado de prestação de serviços a situação é Retornando mas no relatório é mostrado cancelado.
                If oChamado.Motivo.Value = eMotivo.MudancaDestino Then
                    Dim oLocal As New BOLocal
                    If oLocal.Carrega(oChamado.CodOrigem.Value, Trans, Nothing) Then
                        If oLocal.Retornar.HasValue Then
                            oAndamento2.SituacaoStr = BOLocalEnumRetorno.Valor2Texto(CType(oLocal.Retornar.Value, elocalRetorno))
                        End If
                    End If
                End If
                ' The andamento patient summary is built from this patient only, even when the
                ' chamado has several.
                oAndamento2.MontaPaciente1(p.Nome, p.Sexo, p.Idade, p.Meses, p.IdentIgnorada)
                oAndamento2.Salva(Trans)
                Exit Sub 'não faz mais nada
            End If

            Dim f2 As New FiltroEvento
            f2.CodChamado = oChamado.CodChamado.Value
            f2.CodPaciente = p.CodPaciente.Value
            ' All events of this chamado and patient, in the order DBEvento returns them, inside
            ' the same transaction.
            Dim lEventosDoPaciente As List(Of BOEvento) = CarregaArray(f2, 0, Trans, eDatabases.Producao).ToList
            ' Holds the team of the previous event, so a run of consecutive events from one team
            ' is judged once. With teams [3, 3, 5] and this event's team 3, the first two are
            ' skipped and team 5 is checked with MissaoFinalizada.
            Dim iCodEquipeUltima As Integer
            For Each evento As BOEvento In lEventosDoPaciente
                If evento.CodEquipe <> Me.CodEquipe.Value AndAlso evento.CodEquipe <> iCodEquipeUltima AndAlso Not MissaoFinalizada(lEventosDoPaciente, evento.CodEquipe) Then
                    ' Another team has not finished its mission for this patient, so the chamado
                    ' returns to Missao and nothing else is closed.
                    oChamado.Situacao = eSituacaoChamado.Missao
                    oChamado.Salva(Trans)
                    Exit Sub 'não faz mais nada
                End If
                iCodEquipeUltima = evento.CodEquipe
            Next

            'Verifica se o chamado ainda está em Cortesia. Caso esteja, outras equipes podem estar envolvidas.
            If oChamado.Motivo.HasValue AndAlso oChamado.Motivo.Value = eMotivo.MudancaDestino Then
                Dim oLocal As New BOLocal
                If oLocal.Carrega(oChamado.CodOrigem.Value, Trans, Nothing) Then
                    If oLocal.Retornar.HasValue AndAlso (oLocal.Retornar.Value = elocalRetorno.Solicitado Or oLocal.Retornar.Value = elocalRetorno.Previsto) Then
                        Exit Sub
                    End If
                End If
            End If

            'Fim da cortesia.
            p.Situacao = eSituacaoPaciente.EncerradoSemRegulacao
            ' Closes this patient without regulation and saves it in the caller's transaction.
            p.Salva(Trans)

            ' Lets EVTADOR.Torvilia.ControleEncaminhamento act on the patient just closed, in the
            ' same transaction.
            EVTADOR.Torvilia.ControleEncaminhamento.AtualizaEncaminhamentoSeHouver(p.CodPaciente, Trans)
        Next

        ' Runs only after every patient passed the checks above; when oChamado.EncerraChamado
        ' reports success, origin and destination are swapped back and the chamado saved again.
        If oChamado.EncerraChamado(Trans, False) Then
            oChamado.DesinvertendoOrigemDestino()
            oChamado.Salva(Trans)
        End If
    End Sub

    ''' <summary>
    ''' Finds the latest event (by Datahora) of the given team among lEventos and reports whether it
    ''' ended the mission: a Retornando, or an Ocorrencia whose SituacaoEquipe is not Operacional.
    ''' An empty filtered list gives False. Example: team 5 with Deslocar then a later Ocorrencia
    ''' made while ForaDeAcao gives True.
    ''' </summary>
    Public Shared Function MissaoFinalizada(ByVal lEventos As List(Of BOEvento), ByVal CodEquipe As Integer, Optional ByVal oTrans As Object = Nothing) As Boolean
        Try
            Dim oEq As New BOEquipe
            oEq.Carrega(CodEquipe, oTrans)
            ' Rebinds the parameter to a filtered copy; the caller's list is not changed.
            lEventos = lEventos.Where(Function(l) l.CodEquipe = CodEquipe).ToList()
            If lEventos.Count > 0 Then
                ' Keeps the element with the larger Datahora, and the earlier one on a tie because
                ' of >=. Every event of the team must have a Datahora, since .Value is read on
                ' each.
                Dim ultimoEvento As BOEvento = lEventos.Aggregate(Function(f, g) IIf(f.Datahora.Value >= g.Datahora.Value, f, g))
                Return ultimoEvento.Evento = eEventos.Retornando OrElse (ultimoEvento.Evento = eEventos.Ocorrencia AndAlso ultimoEvento.SituacaoEquipe <> eSituacaoEquipe.Operacional)
            Else
                Return False
            End If
        Catch exc As Exception
            Throw exc
        End Try
    End Function

    ''' <summary>
    ''' Handles a scheduled chamado that repeats Ciclico times. When the chamado already has Ciclico
    ''' locals it is closed through EncerraChamado. Otherwise the current local is cloned with its
    ''' planned time moved one day, seven days or one month ahead by Periodicidade, and the
    ''' chamado's CodOrigem is pointed at the new local. Example: Ciclico 4, two locals, Semanal,
    ''' planned day D gives a new local on D + 7.
    ''' </summary>
    Private Sub AvaliaAgendamento(ByVal Local As BOLocal, ByVal Trans As Object)
        Dim fl As New FiltroLocal
        If Local.Chamado.Ciclico.HasValue Then
            fl.CodChamado = Local.CodChamado
            ' The local count is read with no transaction, so it does not see uncommitted locals
            ' from the caller's transaction.
            If BOLocal.CarregaDT(fl, 0, Nothing).Rows.Count = Local.Chamado.Ciclico.Value Then
                Me.EncerraChamado(Trans)
            Else
                Dim oLocalNovo As BOLocal = Local.Clone
                ' A Periodicidade other than the three cases leaves the cloned planned time
                ' unchanged.
                Select Case Local.Chamado.Periodicidade.Value
                    Case ePeriodicidade.Diaria
                        oLocalNovo.DatahoraPrevista = DateAdd(DateInterval.Day, 1, Local.DatahoraPrevista.Value)
                    Case ePeriodicidade.Mensal
                        oLocalNovo.DatahoraPrevista = DateAdd(DateInterval.Month, 1, Local.DatahoraPrevista.Value)
                    Case ePeriodicidade.Semanal
                        oLocalNovo.DatahoraPrevista = DateAdd(DateInterval.Day, 7, Local.DatahoraPrevista.Value)
                End Select
                oLocalNovo.Salva(Trans, False)
                With Local.Chamado
                    .CodOrigem = oLocalNovo.CodLocal.Value
                    .Salva(Trans)
                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds "NomeCurto-Nome, " for each member of this event's team and removes the last ", ";
    ''' two members give "A-X, B-Y" and a team with none gives an empty string.
    ''' </summary>
    Private Function ListaIntegrantes(ByVal Trans As Object)
        Dim sb As New StringBuilder
        Dim f As New FiltroIntegrante
        f.CodEquipe = Me.CodEquipe.Value
        BOIntegrante.CarregaArray(f, 0, Trans).ToList().ForEach(Sub(integ)
                                                                    sb.AppendFormat("{0}-{1}, ", integ.Pessoa.FuncaoProfissional.NomeCurto, integ.Pessoa.Nome)
                                                                End Sub)
        If sb.Length > 0 Then
            sb.Remove(sb.Length - 2, 2)
        End If
        Return sb.ToString
    End Function


#Region "Evento e Equipe Infinita"
    ''' <summary>
    ''' Cria o primeiro evento em uma equipe recém cadastrada
    ''' </summary>
    Public Shared Function InicializaEquipe(ByVal CodEquipe As Integer, ByVal CodUsuario As Integer)
        ' Gives a new team its first event and points the team at it. The factory is not given
        ' Trans, so it opens and commits its own transaction; only the team update below belongs
        ' to Trans. Any failure rolls Trans back and is raised again.
        Dim oEquipe As New BOEquipe
        Dim Trans As Object = Nothing
        Try
            Trans = DBControl.CriaTransacao(eDatabases.Producao)
            oEquipe.Carrega(CodEquipe, Trans)
            Dim oFabrica As New FabricaDeEventos
            oFabrica.Cria(Nothing, oEquipe, CodUsuario, eOrigensEventos.SAPHCliente, eEventos.InicializacaoEquipe)
            ' NewCodEvento holds the saved event id once the factory's Processa has passed its
            ' save step.
            oEquipe.CodEvento = oFabrica.NewCodEvento
            oEquipe.Salva(Trans)
            DBControl.FinalizaTransacao(Trans, True)
            Return True
        Catch exc As Exception
            If Not Trans Is Nothing Then
                If Not Trans.Connection Is Nothing Then
                    DBControl.FinalizaTransacao(Trans, False)
                End If
            End If
            Throw exc
        End Try
    End Function

#End Region

    Public Shared Function ConsultaSucessoErrosPorEquipe(ByVal Filtro As FiltroEvento, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Return DBEvento.ConsultaSucessoErrosPorEquipe(Filtro, Trans, UseDB)
    End Function

    Public Shared Function ConsultaUltimoEventoPorEquipe(ByVal Filtro As FiltroEvento, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Return DBEvento.ConsultaUltimoEventoPorEquipe(Filtro, Trans, UseDB)
    End Function

    Public Shared Function ConsultaHorariosAlarmesPorEquipe(ByVal Filtro As FiltroEvento, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Return DBEvento.ConsultaHorariosAlarmesPorEquipe(Filtro, Trans, UseDB)
    End Function

    Public Shared Function CarregaDTAdvertenciaEquipes(ByVal FiltroRegiao As Integer, ByVal FiltroEventos As String, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Integer
        Return DBEvento.CarregaDTAdvertenciaEquipes(FiltroRegiao, FiltroEventos, nMaxReg, Trans, UseDB)
    End Function
    ''' <summary>
    ''' Runs one CarregaArray query per event code listed in the SaphMovel_AcessoEventoDeRecebimento
    ''' parameter, reusing one filter whose Evento is overwritten each time, and concatenates the
    ''' results in parameter order.
    ''' </summary>
    Public Shared Function EventosRecebimentoDeEvento(ByVal CodEquipe As Integer, ByVal Trans As Object) As BOEvento()
        Dim Filtro As New FiltroEvento
        Filtro.CodEquipe = New Integer?(CodEquipe)

        Dim lEventos As New List(Of BOEvento)
        For Each Evento As Integer In BOParametro.CacheListaCodEventos(eParametros.SaphMovel_AcessoEventoDeRecebimento, Nothing)
            Filtro.Evento = New Integer?(Evento)
            lEventos.AddRange(BOEvento.CarregaArray(Filtro, 0, Trans))
        Next

        Return lEventos.ToArray
    End Function

    ''' <summary>
    ''' Writes msg to the event log as an error; nothing is raised.
    ''' </summary>
    Public Sub TrataErroEnvio(ByVal msg As String)

        BOUtil.EventMsg(msg, EventLogEntryType.Error, BOUtil.eEventID.Indefinido)
    End Sub

    ''' <summary>
    ''' Turns a numeric occurrence code from the device into its ML.Valor text: "-1" and "1" to "12"
    ''' map to keys with a two-digit suffix, so "3" uses the key ending ".03". Any other text is
    ''' returned unchanged, including "03", which matches no case.
    ''' </summary>
    Private Shared Function DescricaoOcorrencia(ByVal Descricao As String) As String
        Select Case Descricao
            Case "-1"
                Return ML.Valor("eEventos_Ocorrencia.Descricao.-1")
            Case "1"
                Return ML.Valor("eEventos_Ocorrencia.Descricao.01")
            Case "2"
                Return ML.Valor("eEventos_Ocorrencia.Descricao.02")
            Case "3"
                Return ML.Valor("eEventos_Ocorrencia.Descricao.03")
            Case "4"
                Return ML.Valor("eEventos_Ocorrencia.Descricao.04")
            Case "5"
                Return ML.Valor("eEventos_Ocorrencia.Descricao.05")
            Case "6"
                Return ML.Valor("eEventos_Ocorrencia.Descricao.06")
            Case "7"
                Return ML.Valor("eEventos_Ocorrencia.Descricao.07")
            Case "8"
                Return ML.Valor("eEventos_Ocorrencia.Descricao.08")
            Case "9"
                Return ML.Valor("eEventos_Ocorrencia.Descricao.09")
            Case "10"
                Return ML.Valor("eEventos_Ocorrencia.Descricao.10")
            Case "11"
                Return ML.Valor("eEventos_Ocorrencia.Descricao.11")
            Case "12"
                Return ML.Valor("eEventos_Ocorrencia.Descricao.12")
            Case Else
                Return Descricao
        End Select
    End Function
    ''' <summary>
    ''' True only when the event code is Ocorrencia and Descricao is exactly "-1"; an event with no
    ''' code gives False through the If.
    ''' </summary>
    Private Shared Function EhEventoOcorrenciaDeUrgencia(ByVal evento As BOEvento, ByVal Descricao As String) As Boolean
        Dim result As Boolean? = If(evento.Evento.HasValue, evento.Evento = eEventos.Ocorrencia, False)
        result = result AndAlso Descricao = "-1"
        Return result
    End Function
    ''' <summary>
    ''' Appends the end time and the reason text to an earlier urgency event and saves it in the
    ''' given transaction; the Descricao setter still cuts the result to 200 characters. Any
    ''' failure, including a missing event, is wrapped in one ApplicationException naming the code,
    ''' with the original as inner exception.
    ''' </summary>
    Private Sub FinalizaEventoUrgencia(ByVal CodEventoUrgencia As Integer, ByVal MotivoFimUrgencia As eMotivoFimUrgencia, ByVal Horario As Date, ByVal oTrans As Object)
        Try
            Dim oEvento As New BOEvento
            If Not oEvento.Carrega(CodEventoUrgencia, oTrans, Nothing) Then
                Throw New ApplicationException("Evento não pode ser carregado ou não existe!")
            End If
            oEvento.Descricao = String.Format("{0} Finalizado em {1} {2} Motivo: {3}", oEvento.Descricao, Horario.ToShortDateString, Horario.ToShortTimeString, BOMotivoFimUrgencia.Valor2Texto(MotivoFimUrgencia))
            oEvento.Salva(oTrans)
        Catch ex As Exception
            Throw New ApplicationException(String.Format("Erro ao finalizar o evento de urgência cod {0}", CodEventoUrgencia), ex)
        End Try
    End Sub

#Region "Teste de equipe"

    ''' <summary>
    ''' Registers the team members listed in Dados and returns a report for the event description.
    ''' Dados is a comma-separated list of person ids; each is looked up by CarregaAK2 and sorted
    ''' into not found, inactive, wrong function or registered. Registered people are saved in one
    ''' call. An empty Dados returns an empty string without touching anything.
    ''' </summary>
    Private Function RegistrarIntegrantes(ByVal CodEquipe As Integer, ByVal Dados As String, ByVal CodUsuario As Integer, ByVal Trans As Object) As String
        Dim oPessoa As BOPessoa

        Dim lCodPessoa As New List(Of Integer)
        Dim MsgErro As New StringBuilder
        Dim AchouMedico As Boolean = False

        If Dados <> String.Empty Then
            Dim args As String() = Dados.Split(New Char() {","c})
            Dim errosNaoEncontrado As New List(Of String)
            Dim msgErrorNaoIntegrante As New List(Of String)
            Dim msgErrorIntegranteJaRemovido As New List(Of String)
            Dim msgErrorIntegranteRemovido As New List(Of String)
            For Each IDPessoa As String In args
                oPessoa = New BOPessoa
                ' CLng then CStr normalises each id, so " 12" becomes "12"; a non-numeric entry
                ' throws InvalidCastException, ending the registration.
                If oPessoa.CarregaAK2(CStr(CLng(IDPessoa)), Trans) Then
                    If oPessoa.Ativo.GetValueOrDefault(False) Then

                        ' A person whose FuncaoProfissional.CodFp is 1 sets AchouMedico, which
                        ' decides whether the warning further down is added.
                        If oPessoa.FuncaoProfissional.CodFp.Value = 1 Then
                            AchouMedico = True
                        End If

                        If oPessoa.FuncaoProfissional.Integrante.GetValueOrDefault(False) Then
                            lCodPessoa.Add(oPessoa.CodPessoa)
                            ' The registered list holds the first word of the name with the id,
                            ' for example a name "X Y" with id "123" gives "X(123)".
                            msgErrorIntegranteRemovido.Add(String.Format("{0}({1})", oPessoa.Nome.Split(New Char() {" "c})(0), IDPessoa))
                        Else
                            msgErrorNaoIntegrante.Add(String.Format("{0}({1})", oPessoa.Nome.Split(New Char() {" "c})(0), IDPessoa))
                        End If

                    Else
                        msgErrorIntegranteJaRemovido.Add(oPessoa.Nome)
                    End If
                Else
                    errosNaoEncontrado.Add(IDPessoa)
                End If
            Next

            If lCodPessoa.Count > 0 Then
                ' All collected people are saved with BOIntegrante.SalvaIntegrantes in one call,
                ' passing "*" and the user, inside the caller's transaction.
                BOIntegrante.SalvaIntegrantes(lCodPessoa, CodEquipe, "*", CodUsuario, Trans)
            End If

            ' Each non-empty list adds one line to the report, in a fixed order: not found,
            ' inactive, wrong function, registered.
            If errosNaoEncontrado.Count > 0 Then
                MsgErro.AppendFormat("Não encontrados: {0}{1}", String.Join(",", errosNaoEncontrado), vbNewLine)
            End If
            If msgErrorIntegranteJaRemovido.Count > 0 Then
                MsgErro.AppendFormat("Inativos: {0}{1}", String.Join(",", msgErrorIntegranteJaRemovido), vbNewLine)
            End If
            If msgErrorNaoIntegrante.Count > 0 Then
                MsgErro.AppendFormat("Função profissional incorreta: {0}{1}", String.Join(",", msgErrorNaoIntegrante), vbNewLine)
            End If
            If msgErrorIntegranteRemovido.Count > 0 Then
                MsgErro.AppendFormat("Integrantes Registrados: {0}{1}", String.Join(",", msgErrorIntegranteRemovido), vbNewLine)

                ' The warning about a missing medico is added only when members were registered,
                ' none had CodFp 1, and the team's type has Medicalizada set to True.
                If Not AchouMedico Then
                    Dim oEquipe As New BOEquipe
                    If oEquipe.Carrega(CodEquipe, Trans) Then
                        Dim oTipoEquipe As New BOTipoEquipe
                        If oTipoEquipe.Carrega(oEquipe.CodTipoEquipe.Value, Nothing) AndAlso oTipoEquipe.Medicalizada.HasValue AndAlso oTipoEquipe.Medicalizada.Value Then
                            MsgErro.AppendFormat("Nenhum médico informado! {0}", vbNewLine)
                        End If
                    End If
                End If
            Else
                ' Reached when Dados was non-empty but nobody could be registered.
                MsgErro.AppendFormat("Formação da equipe não registrada!!! {0}", vbNewLine)
            End If
        End If

        Return MsgErro.ToString()

    End Function

#End Region

    ''' <summary>
    ''' Orders events by Datahora ascending; an event with a Datahora sorts before one without (x
    ''' has, y lacks gives -1) and two without compare equal.
    ''' </summary>
    Public Class BOEventoMaiorData
        Implements IComparer(Of BOEvento)
        Public Function Compare(ByVal x As BOEvento, ByVal y As BOEvento) As Integer Implements System.Collections.Generic.IComparer(Of BOEvento).Compare
            If x.Datahora.HasValue Then
                If y.Datahora.HasValue Then
                    Return x.Datahora.Value.CompareTo(y.Datahora.Value)
                Else
                    Return -1
                End If
            Else
                If y.Datahora.HasValue Then
                    Return 1
                Else
                    Return 0
                End If
            End If
        End Function
    End Class
    ''' <summary>
    ''' Same ordering as BOEventoMaiorData but on DatahoraBanco.
    ''' </summary>
    Public Class BOEventoMaiorDataBanco
        Implements IComparer(Of BOEvento)
        Public Function Compare(ByVal x As BOEvento, ByVal y As BOEvento) As Integer Implements System.Collections.Generic.IComparer(Of BOEvento).Compare
            If x.DatahoraBanco.HasValue Then
                If y.DatahoraBanco.HasValue Then
                    Return x.DatahoraBanco.Value.CompareTo(y.DatahoraBanco.Value)
                Else
                    Return -1
                End If
            Else
                If y.DatahoraBanco.HasValue Then
                    Return 1
                Else
                    Return 0
                End If
            End If
        End Function
    End Class


    ''' <summary>
    ''' Mutable holder for an optional chamado number sent by a device. A holder of Nothing skips
    ''' the device checks entirely; a holder with no Number skips only the chamado comparisons.
    ''' </summary>
    Public Class NumberHolder
        Public Property Number As Integer?
    End Class

    ''' <summary>
    ''' Orders by Tstamp ascending. obj must be a BOEvento or CType throws. When either side lacks a
    ''' Tstamp no Return runs, so the function yields 0 and the two compare as equal.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Dim comparer As BOEvento = CType(obj, BOEvento)
        If comparer.Tstamp.HasValue And Me.Tstamp.HasValue Then
            If comparer.Tstamp < Me.Tstamp Then
                Return 1
            Else
                If comparer.Tstamp > Me.Tstamp Then
                    Return -1
                Else
                    Return 0
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Tells whether the chamado and patient may still be acted on. It returns False when the
    ''' chamado's origin local has no Retornar or has SemRetorno. Otherwise it returns True unless
    ''' the latest event of that chamado and patient has a code listed in the parameter. With an
    ''' empty list or no events the answer is True. The loads use no transaction.
    ''' </summary>
    Public Shared Function VerificaUltimoEventoChamado(ByVal CodigoChamado As Integer, ByVal CodigoPaciente As Integer) As Boolean
        Dim result As Boolean = True
        Dim chamado As New BOChamado
        chamado.Carrega(CodigoChamado, Nothing, Nothing)

        Dim local As New BOLocal
        local.Carrega(chamado.CodOrigem.Value, Nothing, Nothing)

        If local.Retornar.HasValue AndAlso local.Retornar.Value <> elocalRetorno.SemRetorno Then

            Dim codEventos As List(Of Integer) = BOParametro.CacheListaCodEventos(eParametros.Atendimento_ExibeMsnNãoationarViaASeguimentoChamado, Nothing)
            If Not codEventos Is Nothing AndAlso codEventos.Count > 0 Then

                Dim lEventos As List(Of BOEvento) = BOEvento.CarregaArray(New FiltroEvento With {.CodChamado = CodigoChamado,
                                                                                        .CodPaciente = CodigoPaciente}, 0, Nothing, eDatabases.Producao).ToList

                If Not lEventos Is Nothing AndAlso lEventos.Count > 0 AndAlso lEventos.Count > 0 Then
                    ' Latest event by Datahora, keeping the earlier one on a tie; every event
                    ' needs a Datahora for .Value.
                    Dim ultimoEvento As BOEvento = lEventos.Aggregate(Function(f, g) IIf(f.Datahora.Value >= g.Datahora.Value, f, g))
                    result = Not codEventos.Any(Function(y) y = ultimoEvento.Evento.Value)
                End If
            End If
            Return result
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Maps each event group to a display colour. Ocorrencia, Advertencia, Alarme, Aviso and every
    ''' unlisted event come out Black.
    ''' </summary>
    Public Shared Function DefineCor(ByVal evento As eEventos) As System.Drawing.Color
        Select Case evento
            Case eEventos.Deslocar, eEventos.Cancelado
                Return System.Drawing.Color.Red
            Case eEventos.Comunicado, eEventos.Deslocando, eEventos.NoLocal, eEventos.Removendo, eEventos.NoDestino, eEventos.Ciente, eEventos.RemoverPaciente
                Return System.Drawing.Color.Blue
            Case eEventos.Retornando, eEventos.EmRota, eEventos.InicializacaoEquipe, eEventos.InformarIntegrantes
                Return System.Drawing.Color.Green
            Case eEventos.Selecionado
                Return System.Drawing.Color.Orange
            Case eEventos.Ocorrencia, eEventos.Advertencia, eEventos.Alarme, eEventos.Aviso
                Return System.Drawing.Color.Black
            Case Else
                Return System.Drawing.Color.Black
        End Select
    End Function

    ''' <summary>
    ''' Creates one event and everything that depends on it. Fields carry state between the steps of
    ''' Processa, and Processa overwrites rf and oEvento, so the code here makes a new factory for
    ''' every chained event. Entry methods set Chamador, which later steps use to decide which
    ''' validations and side effects apply.
    ''' </summary>
    Public Class FabricaDeEventos

        ''' <summary>
        ''' Nothing means Transacao opens and commits a transaction of its own; a supplied
        ''' transaction is left to the caller to finish.
        ''' </summary>
        Private oTrans As Object = Nothing
        Private Solicitante As ISolicitanteEventos
        Private OrigemEvento As eOrigensEventos
        ''' <summary>
        ''' Event code being created; set by every entry method before Processa.
        ''' </summary>
        Public NovoEvento As eEventos
        Public Descricao As String = ""
        ''' <summary>
        ''' Stays 0 until oEvento is saved; NotificaEventos refuses to send while it is 0.
        ''' </summary>
        Public NewCodEvento As Integer = 0
        ''' <summary>
        ''' Date.MinValue means "not given", and InicializaEvento then uses the server time. The
        ''' Optional Date = Nothing default of Cria is the same value in VB.
        ''' </summary>
        Public DataHoraExt As Date = Date.MinValue
        Private Confirmado As Boolean = False
        Private GPSLat As Double = 0
        Private GPSLong As Double = 0
        ''' <summary>
        ''' When not Nothing, ValidacaoEvento_Device checks the chamado number against the team's
        ''' current chamado and its situation.
        ''' </summary>
        Private CodChamadoDevice As BOEvento.NumberHolder = Nothing
        Private sOdometro As String = ""
        Private sCombustivel As String = ""
        Private oEquipe As BOEquipe
        Private oEquipeNova As BOEquipe
        Private iCodUsuario As Integer?
        Private oUsuarioLogado As BOUsuario
        Public oEvento As BOEvento
        ''' <summary>
        ''' The team's current event as loaded in Inicializa, before this event exists; timing
        ''' lookups, mission checks and several delegated calls use it.
        ''' </summary>
        Private oEventoAnterior As BOEvento
        ''' <summary>
        ''' Event named by a Ciente description; it is cleared after its flag is reset.
        ''' </summary>
        Private oEventoConfirmado As BOEvento
        ''' <summary>
        ''' Earlier event found by TrataDecisaoCore; TrataDescricao copies its description for a
        ''' MudancaDestino Comunicado.
        ''' </summary>
        Private oEventoUltimo As BOEvento
        Private oVeiculo As BOVeiculo
        Private oDecisao As BODecisao
        Private oLocal As BOLocal
        Private oChamado As BOChamado
        ''' <summary>
        ''' True when the caller supplied the transaction; then this factory never commits or rolls
        ''' it back, except in the explicit rollbacks inside the validation steps.
        ''' </summary>
        Private bTExterna As Boolean = False
        Private msgRegistroIntegrantes As String = String.Empty

        ''' <summary>
        ''' Shared with chained factories by passing it along, so all notifications of one user
        ''' action gather in the outermost factory's list.
        ''' </summary>
        Public Notifiers As New List(Of Notifier)
        Public lExceptions As New List(Of Exception)

        Private Chamador As eChamador = eChamador.Indiferente
        Private EquipeFA As Boolean = False
        Private NovaEquipe As Integer?
        ''' <summary>
        ''' In a team change, True makes the old team receive Cancelado instead of Retornando,
        ''' unless its current event is Deslocar.
        ''' </summary>
        Private UtilizarTRUEMessage As Boolean?
        Private bApoioMissao As Boolean = False
        Private CodOrigem As Integer?
        Private CodDestino As Integer?
        ''' <summary>
        ''' Set only after this factory committed its own transaction, so chained factories that run
        ''' in the caller's transaction never send notifications themselves.
        ''' </summary>
        Private bFezTransacao As Boolean = False
        ''' <summary>
        ''' Set in TrataDescricao and read after the save by TrataEventoDeUrgencia.
        ''' </summary>
        Private bEventoUrgencia As Boolean = False
        ''' <summary>
        ''' Result handed back by Cria and TrocaPaciente; steps that fail set its retorno to Falha
        ''' and its msg before throwing.
        ''' </summary>
        Private rf As RetornoFabrica

        Public ReadOnly Property Equipe() As BOEquipe
            Get
                Return oEquipe
            End Get
        End Property

        Public ReadOnly Property Evento() As BOEvento
            Get
                Return oEvento
            End Get
        End Property

#Region "Create"

        ''' <summary>
        ''' General entry point; returns rf instead of a Boolean so the caller can read retorno and
        ''' msg. Chamador CriaNovoEvento turns on the mission checks, the chamado status update and
        ''' the andamento update. When Processa swallows a smartphone error, rf keeps whatever
        ''' retorno the failing step set.
        ''' </summary>
        Public Function Cria(ByVal Solicitante As ISolicitanteEventos, ByVal theEquipe As BOEquipe, ByVal iCodUsuario As Integer?, ByVal OrigemEvento As eOrigensEventos, ByVal evento As eEventos, Optional ByVal Descricao As String = "", Optional ByVal sOdometro As String = "", Optional ByVal sCombustivel As String = "", Optional ByVal DataHoraExt As Date = Nothing, Optional ByVal Confirmado As Boolean = False, Optional ByVal GPSLat As Double = 0, Optional ByVal GPSLong As Double = 0, Optional ByVal CodChamadoDevice As BOEvento.NumberHolder = Nothing, Optional ByVal oTrans As Object = Nothing, Optional ByVal Notifiers As List(Of Notifier) = Nothing) As RetornoFabrica
            Me.Solicitante = Solicitante
            oEquipe = theEquipe
            Me.iCodUsuario = iCodUsuario

            Chamador = eChamador.CriaNovoEvento
            Me.oTrans = oTrans

            Me.OrigemEvento = OrigemEvento
            NovoEvento = evento
            Me.sOdometro = sOdometro
            Me.sCombustivel = sCombustivel
            Me.Descricao = Descricao
            Me.DataHoraExt = DataHoraExt
            Me.Confirmado = Confirmado
            Me.GPSLat = GPSLat
            Me.GPSLong = GPSLong
            Me.CodChamadoDevice = CodChamadoDevice

            If Notifiers IsNot Nothing Then Me.Notifiers = Notifiers

            Processa()

            Return rf
        End Function
        ''' <summary>
        ''' Creates an Ocorrencia. EquipeFA puts the team ForaDeAcao and prefixes "F.A. ";
        ''' NovaEquipe starts a team change in TrataTrocaEquipe; UtilizarTRUEMessage chooses how the
        ''' old team is stood down.
        ''' </summary>
        Public Function CriaOcorrencia(ByVal Solicitante As ISolicitanteEventos, ByVal theEquipe As BOEquipe, ByVal iCodUsuario As Integer?, ByVal OrigemEvento As eOrigensEventos, ByVal Descricao As String, Optional ByVal EquipeFA As Boolean = False, Optional ByVal NovaEquipe As Integer? = Nothing, Optional ByVal UtilizarTRUEMessage As Boolean? = Nothing, Optional ByVal oTrans As Object = Nothing, Optional ByVal Notifiers As List(Of Notifier) = Nothing) As Boolean
            Me.Solicitante = Solicitante
            oEquipe = theEquipe
            Me.iCodUsuario = iCodUsuario

            Chamador = eChamador.CriaOcorrencia
            Me.oTrans = oTrans

            Me.OrigemEvento = OrigemEvento
            NovoEvento = eEventos.Ocorrencia
            Me.Descricao = Descricao
            Me.EquipeFA = EquipeFA
            Me.NovaEquipe = NovaEquipe
            Me.UtilizarTRUEMessage = UtilizarTRUEMessage

            If Notifiers IsNot Nothing Then Me.Notifiers = Notifiers
            Return Processa()
        End Function
        ''' <summary>
        ''' Reserves a team for a decision. UsuarioLogado must not be Nothing, since its CodUsuario
        ''' is read at once; TrataLiberaEquipe later frees the decision's previous team and
        ''' AtualizaEquipe records the reservation.
        ''' </summary>
        Public Function CriaSelecionado(ByVal theEquipe As BOEquipe, ByVal _Decisao As BODecisao, ByVal UsuarioLogado As BOUsuario, ByVal OrigemEvento As eOrigensEventos, Optional ByVal oTrans As Object = Nothing, Optional ByVal Notifiers As List(Of Notifier) = Nothing) As Boolean
            oEquipe = theEquipe
            oDecisao = _Decisao
            oUsuarioLogado = UsuarioLogado
            iCodUsuario = UsuarioLogado.CodUsuario

            Chamador = eChamador.CriaEventoSelecao
            Me.oTrans = oTrans

            Me.OrigemEvento = OrigemEvento
            NovoEvento = eEventos.Selecionado

            If Notifiers IsNot Nothing Then Me.Notifiers = Notifiers

            Return Processa()
        End Function
        ''' <summary>
        ''' iCodUsuario must have a value, because the logged user is loaded from it straight away.
        ''' </summary>
        Public Function CriaCancelado(ByVal Solicitante As ISolicitanteEventos, ByVal theEquipe As BOEquipe, ByVal iCodUsuario As Integer?, ByVal _Decisao As BODecisao, ByVal OrigemEvento As eOrigensEventos, Optional ByVal Descricao As String = "", Optional ByVal Chamador As eChamador = eChamador.Indiferente, Optional ByVal oTrans As Object = Nothing, Optional ByVal Notifiers As List(Of Notifier) = Nothing) As Boolean
            Me.oTrans = oTrans

            Me.Solicitante = Solicitante
            oEquipe = theEquipe
            Me.iCodUsuario = iCodUsuario
            oUsuarioLogado = New BOUsuario
            oUsuarioLogado.Carrega(iCodUsuario.Value, oTrans)
            oDecisao = _Decisao
            Me.Chamador = Chamador
            Me.OrigemEvento = OrigemEvento
            NovoEvento = eEventos.Cancelado
            Me.Descricao = Descricao

            If Notifiers IsNot Nothing Then Me.Notifiers = Notifiers

            Return Processa()
        End Function

        ''' <summary>
        ''' IMPORTANTE: Ao modificar essa rotina, manter os todos os tipos de Chamadores dos eventos para que não ocorra 
        '''             erros de execução por falta de métodos.
        ''' </summary>
        Public Function CriaDeslocar(ByVal Solicitante As ISolicitanteEventos, ByVal theEquipe As BOEquipe,
                                     ByVal _Decisao As BODecisao, ByVal iCodUsuario As Integer,
                                     ByVal OrigemEvento As eOrigensEventos, Optional ByVal CodOrigem As Integer? = Nothing,
                                     Optional ByVal _Local As BOLocal = Nothing, Optional ByVal bApoioMissao As Boolean = False,
                                     Optional ByVal Chamador As eChamador = eChamador.Indiferente,
                                     Optional ByVal oTrans As Object = Nothing, Optional ByVal Notifiers As List(Of Notifier) = Nothing) As Boolean

            ' theEquipe may be Nothing; Inicializa then takes the team from the decision's
            ' CodEquipe. A CodOrigem together with _Local makes Inicializa reload that local by
            ' CodOrigem.
            Me.Solicitante = Solicitante
            oDecisao = _Decisao
            Me.iCodUsuario = iCodUsuario
            oUsuarioLogado = New BOUsuario
            oUsuarioLogado.Carrega(iCodUsuario, oTrans)

            Me.Chamador = Chamador
            Me.OrigemEvento = OrigemEvento
            If CodOrigem.HasValue Then
                Me.CodOrigem = CodOrigem
            End If
            oLocal = _Local
            Me.bApoioMissao = bApoioMissao

            Me.oTrans = oTrans
            If Not theEquipe Is Nothing Then
                oEquipe = theEquipe
            End If
            NovoEvento = eEventos.Deslocar


            If Notifiers IsNot Nothing Then Me.Notifiers = Notifiers

            Return Processa()
        End Function

        ''' <summary>
        ''' A destination local with a CodLocal is stored as CodDestino, so Inicializa reloads it by
        ''' that id unless a CodOrigem is also set.
        ''' </summary>
        Public Function CriaComunicado(ByVal Solicitante As ISolicitanteEventos, ByVal theEquipe As BOEquipe, ByVal _Decisao As BODecisao, ByVal iCodUsuario As Integer?, ByVal OrigemEvento As eOrigensEventos, ByVal _LocalDestino As BOLocal, ByVal bApoioMissao As Boolean, Optional ByVal Descricao As String = "", Optional ByVal Chamador As eChamador = eChamador.Indiferente, Optional ByVal oTrans As Object = Nothing, Optional ByVal Notifiers As List(Of Notifier) = Nothing) As Boolean
            Me.Chamador = Chamador
            Me.oTrans = oTrans

            Me.Solicitante = Solicitante
            oEquipe = theEquipe
            Me.iCodUsuario = iCodUsuario
            oUsuarioLogado = New BOUsuario
            oUsuarioLogado.Carrega(iCodUsuario.Value, oTrans)
            oDecisao = _Decisao
            If _LocalDestino IsNot Nothing Then
                If _LocalDestino.CodLocal.HasValue Then
                    CodDestino = _LocalDestino.CodLocal
                End If
            End If
            oLocal = _LocalDestino
            Me.OrigemEvento = OrigemEvento
            NovoEvento = eEventos.Comunicado
            Me.Descricao = Descricao
            Me.bApoioMissao = bApoioMissao

            If Notifiers IsNot Nothing Then Me.Notifiers = Notifiers

            Return Processa()
        End Function

        ''' <summary>
        ''' Cria o evento de retirada do paciente 
        ''' </summary>
        Public Function CriaRemoverPacienteTransporte(ByVal Solicitante As ISolicitanteEventos, ByVal theEquipe As BOEquipe, ByVal iCodUsuario As Integer?, ByVal OrigemEvento As eOrigensEventos, ByVal Chamador As eChamador, ByVal datahora As DateTime, Optional ByVal oTrans As Object = Nothing, Optional ByVal Notifiers As List(Of Notifier) = Nothing) As Boolean

            ' The given time becomes the event time, going through the same future-time checks in
            ' InicializaEvento as any other external time.
            Me.Solicitante = Solicitante
            oEquipe = theEquipe
            Me.iCodUsuario = iCodUsuario
            DataHoraExt = datahora

            Me.Chamador = Chamador

            Me.oTrans = oTrans

            Me.OrigemEvento = OrigemEvento
            NovoEvento = eEventos.RemoverPaciente

            If Notifiers IsNot Nothing Then Me.Notifiers = Notifiers

            Return Processa()
        End Function

        Public Function CriaRetornando(ByVal Solicitante As ISolicitanteEventos, ByVal theEquipe As BOEquipe, ByVal iCodUsuario As Integer?, ByVal OrigemEvento As eOrigensEventos, Optional ByVal Chamador As eChamador = eChamador.Indiferente, Optional ByVal oTrans As Object = Nothing, Optional ByVal Notifiers As List(Of Notifier) = Nothing) As Boolean
            Me.Solicitante = Solicitante
            oEquipe = theEquipe
            Me.iCodUsuario = iCodUsuario
            Me.Chamador = Chamador
            Me.oTrans = oTrans

            Me.OrigemEvento = OrigemEvento
            NovoEvento = eEventos.Retornando

            If Notifiers IsNot Nothing Then Me.Notifiers = Notifiers

            Return Processa()
        End Function

        ''' <summary>
        ''' Like Cria but with an explicit decision; Inicializa only takes the decision from the
        ''' previous event when oDecisao is Nothing, so the one supplied here is kept.
        ''' </summary>
        Public Function TrocaPaciente(ByVal Solicitante As ISolicitanteEventos, ByVal theEquipe As BOEquipe, ByVal iCodUsuario As Integer?, ByVal OrigemEvento As eOrigensEventos, ByVal evento As eEventos, ByVal decisao As BODecisao, Optional ByVal oTrans As Object = Nothing, Optional ByVal Notifiers As List(Of Notifier) = Nothing) As RetornoFabrica
            Me.Solicitante = Solicitante
            oEquipe = theEquipe
            Me.iCodUsuario = iCodUsuario

            Chamador = eChamador.CriaNovoEvento
            Me.oTrans = oTrans
            oDecisao = decisao
            Me.OrigemEvento = OrigemEvento
            NovoEvento = evento

            If Notifiers IsNot Nothing Then Me.Notifiers = Notifiers

            Processa()

            Return rf
        End Function

#End Region

        ''' <summary>
        ''' Runs the creation steps in a fixed order. Context is loaded first, because every later
        ''' step reads oEquipe, oEventoAnterior, oDecisao, oLocal and oChamado. Validations and
        ''' derived values come before the save, steps that need NewCodEvento come after it, the
        ''' commit precedes notification so only committed events are announced. Returns True on
        ''' success and False only when the catch swallows a smartphone error.
        ''' </summary>
        Private Function Processa()
            rf = New RetornoFabrica
            ' Indefinido until a step sets Falha or the chain reaches Gravou.
            rf.retorno = eRetornoFabrica.Indefinido

            Try
                Transacao()

                Inicializa()

                InicializaEvento()

                ValidacaoEvento()

                TrataLiberaEquipe()

                TrataCiente()

                AvaliaObservacaoClassificada()

                TrataDecisaoTempoResposta()

                TrataDecisaoTempoDeslocamento()

                TrataDecisaoTempoAcionamento()

                TrataDecisaoTempoPartida()

                TrataDecisaoTempoAtendimentoLocal()

                TrataDescricao()

                TrataChamado()

                TrataUtilizarModuloGPS()

                ' NewCodEvento is taken from the saved row; everything from here on depends on it.
                oEvento.Salva(oTrans)
                NewCodEvento = oEvento.CodEvento.Value
                ValidacaoEquipeEmOutroChamado()
                TrataEventoDeUrgencia()
                TrataEncerramentoChamado()

                ' Must follow TrataEventoDeUrgencia and TrataEncerramentoChamado, because those
                ' change fields of oEquipe that only this step saves.
                AtualizaEquipe()

                TrataAndamento()

                TrataTrocaEquipe()

                GuardaNotificacao()

                SolicitaEnvioBoletim()

                ' Chained events are created after the team update, so their Inicializa reads this
                ' event as the team's previous event.
                EncaminhaEventoSeguinte()

                FinalizaTransacao()

                NotificaEventos()

                rf.retorno = eRetornoFabrica.Gravou
                Return True
            Catch ex As Exception
                Try
                    ' Rolls back only a transaction this factory opened; FinalizaTransacao sets
                    ' oTrans to Nothing after a commit, so a committed transaction is not touched
                    ' here.
                    If Not oTrans Is Nothing AndAlso Not oTrans.Connection Is Nothing AndAlso Not bTExterna Then
                        DBControl.FinalizaTransacao(oTrans, False)
                    End If
                Catch ex2 As Exception
                    DBControl.EventMsgs(ex2.ToString, EventLogEntryType.Error)
                End Try

                ' A failed smartphone event is recorded as a new Ocorrencia carrying the error
                ' text, made by a fresh factory with no transaction, so it commits on its own even
                ' when this one rolled back. The original error is raised again only for teams on
                ' the Antigo smartphone system; for other teams it is swallowed and Processa
                ' returns False.
                If OrigemEvento = eOrigensEventos.SAPHMovel Then
                    'Cria uma ocorrencia pelo smartphone
                    Dim msgerro As String = String.Format("Evento {0} solicitado via SAPH Móvel às {1} foi rejeitado pelo seguinte erro: {2}.", BOEventos.Valor2Texto(NovoEvento), DataHoraExt, ex.Message)
                    Dim fabrica As New FabricaDeEventos()
                    fabrica.CriaOcorrencia(Solicitante, oEquipe, iCodUsuario, eOrigensEventos.SAPHMovel, msgerro)

                    'se antigo android, retorna erro
                    If oEquipe.SaphMovelSistema = eSaphMovelSistema.Antigo Then
                        Throw ex
                    End If
                Else
                    ' For other origins the original exception is raised as is whenever a new
                    ' team, the team or the decision is known; only when all are Nothing is it
                    ' wrapped in a message with the full exception text.
                    If Not oEquipeNova Is Nothing AndAlso oEquipeNova.CodEquipe.HasValue Then Throw ex
                    If Not oEquipe Is Nothing Then Throw ex
                    If Not oDecisao Is Nothing Then Throw ex

                    Throw New ApplicationException(String.Format("BOEvento.CriaNovoEvento: Não foi possível criar o Evento. Detalhes: {0}", ex.ToString))
                End If
            End Try

            Return False
        End Function

        ''' <summary>
        ''' Opens a Producao transaction when none was supplied. A connection failure sets rf.msg
        ''' and throws with the original as inner exception; rf already exists because Processa
        ''' creates it first.
        ''' </summary>
        Private Sub Transacao()
            If oTrans Is Nothing Then
                bTExterna = False
                Try
                    oTrans = DBControl.CriaTransacao(eDatabases.Producao)
                Catch exc As Exception
                    Dim msg As String = String.Format("{0}", ML.Valor("WErroDeConexaoBD"))
                    rf.msg = msg
                    Throw New Exception(msg, exc)
                End Try
            Else
                bTExterna = True
            End If
        End Sub

        ''' <summary>
        ''' Loads the context every later step reads. The team is reloaded from the database even
        ''' when the caller passed one, so unsaved changes on that object are replaced. The previous
        ''' event is the team's current CodEvento, and the decision comes from it only when the
        ''' caller gave none.
        ''' </summary>
        Private Sub Inicializa()
            'Inicializa os objetos necessários
            If Not oEquipe Is Nothing Then
                If oEquipe.CodEquipe.HasValue Then
                    oEquipe.Carrega(oEquipe.CodEquipe.Value, oTrans)
                    If oEquipe.CodEvento.HasValue Then
                        oEventoAnterior = New BOEvento
                        oEventoAnterior.Carrega(oEquipe.CodEvento.Value, oTrans, Nothing)
                        If oEventoAnterior.CodDecisao.HasValue And oDecisao Is Nothing Then
                            oDecisao = New BODecisao
                            oDecisao.Carrega(oEventoAnterior.CodDecisao.Value, oTrans, Nothing)
                        End If
                    End If
                End If
            End If

            ' Local priority: CodOrigem, then CodDestino (both only when a local object was passed
            ' in to reload), then the decision's CodLocal.
            If (CodOrigem.HasValue AndAlso Not oLocal Is Nothing) Or (CodDestino.HasValue AndAlso Not oLocal Is Nothing) Then
                If CodOrigem.HasValue Then
                    oLocal.Carrega(CodOrigem.Value, oTrans, Nothing)
                Else
                    oLocal.Carrega(CodDestino.Value, oTrans, Nothing)
                End If
            ElseIf Not oDecisao Is Nothing Then
                If oDecisao.CodLocal.HasValue Then
                    oLocal = New BOLocal
                    oLocal.Carrega(oDecisao.CodLocal.Value, oTrans, Nothing)
                End If
            End If
            If Not oLocal Is Nothing Then 'já foi carregado
                If oLocal.CodChamado.HasValue Then
                    oChamado = New BOChamado
                    oChamado.Carrega(oLocal.CodChamado.Value, oTrans, Nothing)
                    ' For MudancaDestino the local is switched to the chamado's origin or
                    ' destination. Example: NoLocal keeps bPrestarServico False, so oLocal becomes
                    ' the chamado destination; a Comunicado uses the origin only when the
                    ' decision's TipoDecisao is BO_Aprovado.
                    If oChamado.Motivo = eMotivo.MudancaDestino Then

                        Dim bPrestarServico As Boolean = False
                        Select Case NovoEvento
                            Case eEventos.Comunicado
                                bPrestarServico = (oDecisao.TipoDecisao = eTipoDecisao.BO_Aprovado)
                            Case eEventos.NoLocal, eEventos.Removendo, eEventos.NoDestino, eEventos.Indisponivel, eEventos.RemoverPaciente
                                bPrestarServico = False
                            Case Else
                                bPrestarServico = True
                        End Select

                        If bPrestarServico Then
                            If oChamado.CodOrigem.HasValue Then
                                oLocal.Carrega(oChamado.CodOrigem.Value, oTrans, Nothing)
                            End If

                        Else
                            If oChamado.CodDestino.HasValue Then
                                oLocal.Carrega(oChamado.CodDestino.Value, oTrans, Nothing)
                            End If

                        End If
                    End If
                End If
            End If

            ' NoDestino and Removendo cannot be recorded for a chamado with no destination; rf
            ' gets Falha before the throw.
            If (NovoEvento = eEventos.NoDestino Or NovoEvento = eEventos.Removendo) AndAlso Not oChamado Is Nothing Then
                If Not oChamado.CodDestino.HasValue Then
                    Dim msg = ML.Valor("fabricadeeventos.msg.002")
                    rf.retorno = eRetornoFabrica.Falha
                    rf.msg = msg
                    Throw New ApplicationException(msg)
                End If
            End If

            Dim iCodEquipe As Integer
            ' With no team supplied, the id comes from NovaEquipe, else from the decision's
            ' CodEquipe; with neither, iCodEquipe stays 0 and that id is what Carrega is asked
            ' for.
            If oEquipe Is Nothing Then
                If NovaEquipe.HasValue Then
                    iCodEquipe = NovaEquipe.Value
                Else
                    If oDecisao.CodEquipe.HasValue Then
                        iCodEquipe = oDecisao.CodEquipe.Value
                    End If
                End If
                oEquipe = New BOEquipe
                If oEquipe.Carrega(iCodEquipe, oTrans) Then
                    If oEquipe.CodEvento.HasValue Then
                        oEventoAnterior = New BOEvento
                        oEventoAnterior.Carrega(oEquipe.CodEvento.Value, oTrans, Nothing)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Builds the new event in memory from the loaded context; nothing is saved here except,
        ''' for odometer readings, the vehicle.
        ''' </summary>
        Private Sub InicializaEvento()

            'Inicializa o evento
            oEvento = New BOEvento
            oEvento.CodUsuario = iCodUsuario
            oEvento.OrigemEvento = OrigemEvento
            oEvento.Evento = NovoEvento
            ' The decision is linked only for mission events, Retornando and Ocorrencia; other
            ' events are stored without CodDecisao.
            If (Not oDecisao Is Nothing AndAlso oDecisao.CodDecisao.HasValue) And (BOEventos.EhEventoDeMissao(NovoEvento) Or NovoEvento = eEventos.Retornando Or NovoEvento = eEventos.Ocorrencia) Then
                oEvento.CodDecisao = oDecisao.CodDecisao
            End If
            oEvento.CodEquipe = oEquipe.CodEquipe
            ' The situation is captured before AtualizaEquipe changes the team, so the event
            ' records the team state at the time it arrived.
            If EquipeFA Then
                oEvento.SituacaoEquipe = eSituacaoEquipe.ForaDeAcao
            Else
                oEvento.SituacaoEquipe = oEquipe.Situacao
            End If

            ' The server clock is the reference for every time check below and is stored as
            ' DatahoraBanco.
            Dim DataHoraBanco As Date = BOMisc.DataHoraAtual(Nothing, Nothing)
            If DataHoraExt = Date.MinValue Then
                DataHoraExt = DataHoraBanco
            Else
                ' Any external time more than one day ahead of the server is refused; with server
                ' time T, T + 25 h fails while T + 23 h passes this check.
                If DataHoraExt > DataHoraBanco.AddDays(1) Then
                    Dim msg As String = ML.Valor("frmControleTrafego.msg.005")
                    rf.retorno = eRetornoFabrica.Falha
                    rf.msg = msg
                    Throw New ApplicationException(msg)
                End If
            End If

            ' Smartphone times get a stricter rule: a time later than the server by more than
            ' DiferencaMaximaMinutosEventosSmartphone minutes is logged and refused, and a smaller
            ' lead is clamped to the server time. With tolerance 5 and server 12:00, 12:03 is
            ' stored as 12:00 and 12:07 is refused; with no parameter value, any future time is
            ' refused.
            If OrigemEvento = eOrigensEventos.SAPHMovel Then

                Dim minutosTolerancia As Integer? = Nothing
                Dim oParametro As New BOParametro

                If oParametro.CarregaAK1(eParametros.DiferencaMaximaMinutosEventosSmartphone, Nothing, oTrans) Then
                    If oParametro.ValorInt.HasValue Then
                        minutosTolerancia = oParametro.ValorInt.Value
                    End If
                End If

                If DataHoraExt > DataHoraBanco Then
                    If Not minutosTolerancia.HasValue OrElse DataHoraExt > DataHoraBanco.AddMinutes(minutosTolerancia.Value) Then
                        Dim errorMsg As String = String.Format("{0} - data smart: {1}  - data servidor: {2}", ML.Valor("fabricadeeventos.msg.001"), DataHoraExt.ToString, DataHoraBanco.ToString)
                        Dim erro As New ApplicationException(errorMsg)
                        BOUtil.EventMsg(erro, EventLogEntryType.Error, BOUtil.eEventID.SAPHMovelService_DataSmartPhoneMaiorQueDataServidor)
                        rf.retorno = eRetornoFabrica.Falha
                        rf.msg = errorMsg
                        Throw erro
                    End If

                    DataHoraExt = DataHoraBanco
                End If

            End If

            oEvento.Datahora = DataHoraExt
            oEvento.DatahoraBanco = DataHoraBanco
            ' Confirmation is stamped with the server time, not the device time.
            If Confirmado Then oEvento.Confirmado = DataHoraBanco

            ' For InformarIntegrantes, Descricao holds the list of person ids; the report returned
            ' becomes the event text in TrataDescricao.
            If NovoEvento = eEventos.InformarIntegrantes Then
                msgRegistroIntegrantes = oEventoAnterior.RegistrarIntegrantes(oEvento.CodEquipe, Descricao, iCodUsuario, oTrans)
            End If

            ' Odometer obligation: when the team parameter MonitoramentoEventosMissaoRelevante is
            ' on and the event code is in the configured list, a mission event needs an odometer
            ' only when the chamado motive is in MotivosComPontoDeParada, while any other listed
            ' event always needs one.
            Dim codEventosPainelDeControle As List(Of Integer) = BOParametro.CacheListaCodEventos(eParametros.CodEventosPontoDeParadaPainelDeControle, Nothing)

            'Carrega os motivos de chamados com Ponto de Parada
            Dim MotivosPontoDeParada As List(Of Integer) = BOParametro.CacheListaCodEventos(eParametros.MotivosComPontoDeParada, Nothing)

            'Carrega o parametro da equipe para avaliar se o evento  de missão necessita.
            Dim oParametroEquip As New BOParametroEquipe
            If oParametroEquip.CarregaAK1(BOParametroEquipe.eParametrosEquipe.MonitoramentoEventosMissaoRelevante, oEvento.CodEquipe, Nothing) Then
                If oParametroEquip.ValorBit Then

                    If codEventosPainelDeControle IsNot Nothing AndAlso codEventosPainelDeControle.Count > 0 Then

                        If codEventosPainelDeControle.Any(Function(y) y = NovoEvento) Then
                            If BOEventos.EhEventoDeMissao(NovoEvento) Then
                                ' oChamado is read here, so a listed mission event needs a loaded
                                ' chamado to reach this test.
                                If MotivosPontoDeParada.Any(Function(a) a = oChamado.Motivo) AndAlso String.IsNullOrEmpty(sOdometro) Then
                                    Dim erro As String = ML.Valor("frmControleTrafego.msg.009") ' msg.009=Obrigatório registrar odômetro!
                                    rf.retorno = eRetornoFabrica.Falha
                                    rf.msg = erro
                                    Throw New ApplicationException(erro)
                                End If
                            Else
                                If String.IsNullOrEmpty(sOdometro) Then
                                    Dim erro As String = ML.Valor("frmControleTrafego.msg.009") ' msg.009=Obrigatório registrar odômetro!
                                    rf.retorno = eRetornoFabrica.Falha
                                    rf.msg = erro
                                    Throw New ApplicationException(erro)
                                End If
                            End If
                        End If

                    End If
                End If
            End If

            ' A given odometer is stored on the event and checked against the team's vehicle,
            ' reloaded fresh. A reading below the stored value is refused; so is a jump above
            ' LimiteOdometro. With stored 10000 and limit 500, 10600 is refused (jump 600) and
            ' 10400 is saved to the vehicle. A vehicle with no stored odometer accepts any
            ' reading.
            If Not String.IsNullOrEmpty(sOdometro) Then
                oEvento.Odometro = CType(sOdometro, Integer)

                'atualização quando não há um controle de quilometragem
                Dim oEquipeAux As New BOEquipe
                oEquipeAux.Carrega(oEquipe.CodEquipe.Value, oTrans)

                If oEquipeAux.CodVeiculo.HasValue Then
                    oVeiculo = New BOVeiculo
                    If oVeiculo.Carrega(oEquipeAux.CodVeiculo.Value, oTrans) Then
                        Dim msgErro As String = ""
                        Dim erro As Boolean = False

                        Dim odometro As Integer = Integer.Parse(sOdometro)
                        If oVeiculo.Odometro.HasValue Then

                            'aqui simplesmente atualiza
                            Dim odometroVeiculo As Integer = oVeiculo.Odometro.Value
                            If odometro < odometroVeiculo Then
                                ' Equipe is the factory property returning oEquipe; its Veiculo
                                ' supplies the plate in the message.
                                msgErro = String.Format("{0} placa: {1}", ML.Valor("frmControleTrafego.msg.006"), Equipe.Veiculo.Placa)
                                erro = True

                            Else
                                If oVeiculo.LimiteOdometro.HasValue Then
                                    If odometro - odometroVeiculo > oVeiculo.LimiteOdometro.Value Then
                                        msgErro = String.Format("{0} placa: {1}", ML.Valor("frmControleTrafego.msg.007"), Equipe.Veiculo.Placa)
                                        erro = True
                                    End If
                                End If
                            End If
                        End If
                        If erro Then
                            rf.retorno = eRetornoFabrica.Falha
                            rf.msg = msgErro
                            Throw New ApplicationException(msgErro)
                        Else
                            oVeiculo.Odometro = Integer.Parse(sOdometro)
                            oVeiculo.Salva(oTrans)
                        End If
                    End If

                End If

            End If

            ' A refuelling event keeps odometer and fuel and drops CodDecisao, so it is never tied
            ' to a decision.
            If NovoEvento = eEventos.Abastecimento Then
                If sOdometro <> String.Empty Then
                    Me.oEvento.Odometro = CType(sOdometro, Integer)
                End If
                If sCombustivel <> String.Empty Then
                    Me.oEvento.Combustivel = CType(sCombustivel, Single)
                End If
                oEvento.CodDecisao = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Enforces team reservation and mission state. A team with a CodEventoSelecao accepts only
        ''' Deslocar, Selecionado, a plain Ocorrencia (no F.A., no team change) or EmRota from
        ''' PainelControle, since And binds tighter than Or in that last pair. Deslocar additionally
        ''' needs the reserving user. Without a reservation, Deslocar is accepted only from
        ''' InternoTrocaDeEquipe.
        ''' </summary>
        Private Sub ValidacaoEvento()
            If Not oEquipe Is Nothing AndAlso oEquipe.CodEventoSelecao.HasValue Then
                If Not (NovoEvento = eEventos.Deslocar Or NovoEvento = eEventos.Selecionado Or (NovoEvento = eEventos.Ocorrencia And Not EquipeFA And Not NovaEquipe.HasValue) Or NovoEvento = eEventos.EmRota And OrigemEvento = eOrigensEventos.PainelControle) Then
                    rf.retorno = eRetornoFabrica.Falha
                    rf.msg = "Não é possível criar um Evento porque a Equipe está selecionada por um Médico Regulador."
                    Throw New ApplicationException(rf.msg)
                ElseIf NovoEvento = eEventos.Deslocar Then
                    'Só pode ter deslocamento se for do mesmo médico que selecionou
                    Dim oEventoSel As New BOEvento
                    If oEventoSel.Carrega(oEquipe.CodEventoSelecao.Value, oTrans, Nothing) Then
                        ' The user who created the selection event must be the one asking for
                        ' Deslocar; an event without a user counts as user 0.
                        If oEventoSel.CodUsuario.GetValueOrDefault(0) <> iCodUsuario Then
                            rf.retorno = eRetornoFabrica.Falha
                            rf.msg = "Esta equipe está reservada para outro Médico Regulador"
                            Throw New ApplicationException(rf.msg)
                        End If
                    End If
                End If
            ElseIf NovoEvento = eEventos.Deslocar And Chamador <> eChamador.InternoTrocaDeEquipe Then
                rf.retorno = eRetornoFabrica.Falha
                rf.msg = "A equipe não está mais selecionada ou foi utilizada recentemente para outro chamado."
                Throw New ApplicationException(rf.msg)
            End If

            ' Only events from CriaNovoEvento are checked against the mission state of the
            ' previous event.
            If Chamador = eChamador.CriaNovoEvento Then
                If Not oEventoAnterior Is Nothing Then
                    If BOEventos.EhEventoDeMissao(NovoEvento) Then
                        ' A mission event needs the previous event to be tied to a decision, that
                        ' is the team must already be in mission.
                        If oEventoAnterior.CodDecisao Is Nothing Then
                            Dim msg As String = String.Format("Não é possível criar um evento vinculado a um chamado com a Equipe fora de Missão. Equipe: {0} Descrição: {1}", oEquipe.CodEquipe, oEventoAnterior.Descricao)
                            rf.retorno = eRetornoFabrica.Falha
                            rf.msg = msg
                            Throw New ApplicationException(msg)
                        End If
                    End If
                    ' A team whose current event is a mission event may not receive an
                    ' out-of-mission event; its own transaction is rolled back here before the
                    ' throw. Any other event goes on to the device check.
                    If BOEventos.EhEventoDeMissao(oEventoAnterior.Evento.Value) Then
                        If BOEventos.EhEventoForaDeMissao(NovoEvento) Then
                            'Não pode criar eventos fora de missão para as equipes em missão
                            If Not oTrans Is Nothing Then
                                If Not oTrans.Connection Is Nothing Then
                                    If Not bTExterna Then DBControl.FinalizaTransacao(oTrans, False)
                                End If
                            End If
                            Dim msg As String = String.Format("Não é possível criar Eventos Fora de Missão com a Equipe Em Missão para a Equipe: {0}-{1}", oEquipe.CodEquipe, oEventoAnterior.Descricao)
                            rf.retorno = eRetornoFabrica.Falha
                            rf.msg = msg
                            Throw New ApplicationException(msg)
                        Else
                            ValidacaoEvento_Device()
                        End If
                    End If

                ElseIf BOEventos.EhEventoDeMissao(NovoEvento) Then
                    'Não pode criar evento de campo para equipe fora de missão
                    Dim msg As String = String.Format("Não é possível criar um evento vinculado a um chamado com a Equipe fora de Missão. Equipe: {0} Descrição: {1}", oEquipe.CodEquipe, Descricao)
                    rf.retorno = eRetornoFabrica.Falha
                    rf.msg = msg
                    Throw New ApplicationException(msg)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Checks a chamado number sent by the device. It must match the chamado of the previous
        ''' event's decision local, and it must not be Interrompido or ENCERRADO. A mismatch rolls
        ''' back this factory's own transaction before throwing.
        ''' </summary>
        Private Sub ValidacaoEvento_Device()
            If Not CodChamadoDevice Is Nothing Then
                If oEventoAnterior.CodDecisao.HasValue AndAlso oEventoAnterior.Decisao.CodLocal.HasValue AndAlso oEventoAnterior.Decisao.Local.CodChamado.HasValue Then
                    If CodChamadoDevice.Number.HasValue Then
                        If CodChamadoDevice.Number.Value <> oEventoAnterior.Decisao.Local.CodChamado.Value Then

                            If Not oTrans Is Nothing AndAlso Not oTrans.Connection Is Nothing AndAlso Not bTExterna Then
                                DBControl.FinalizaTransacao(oTrans, False)
                            End If

                            Dim msg As String = String.Format("Não é possível criar o Evento {0} no chamado {1} enviado pelo Dispositivo. oAndamento Equipe está em atendimento do chamado {2} na Central. Equipe: {3}-{4}", NovoEvento, CodChamadoDevice.Number.Value, oEventoAnterior.Decisao.Local.CodChamado.Value, oEquipe.CodEquipe, Descricao)
                            rf.retorno = eRetornoFabrica.Falha
                            rf.msg = msg
                            Throw New ApplicationException(msg)
                        End If
                    End If
                End If
                If CodChamadoDevice.Number.HasValue Then
                    ' A local oChamado is used here, leaving the factory's oChamado field
                    ' untouched.
                    Dim oChamado As New BOChamado
                    oChamado.Carrega(CodChamadoDevice.Number.Value, oTrans, Nothing)
                    If oChamado.Situacao = eSituacaoChamado.Interrompido OrElse oChamado.Situacao = eSituacaoChamado.ENCERRADO Then

                        Dim nummerChamado As String = ""
                        If CodChamadoDevice.Number.HasValue Then
                            nummerChamado = CStr(CodChamadoDevice.Number.Value)
                        End If

                        Dim codChamado As String = ""
                        If Not oChamado Is Nothing AndAlso oChamado.CodChamado.HasValue Then
                            codChamado = CStr(oChamado.CodChamado.Value)
                        End If

                        'Cria uma ocorrencia pelo smartphone
                        Dim msg As String = String.Format("Não é possível criar o Evento '{0}' no chamado '{1}' enviado pelo Dispositivo. Este chamado já foi concluído. Equipe: '{3}'-'{4}'", NovoEvento, nummerChamado, codChamado, oEquipe.CodEquipe, Descricao)
                        rf.retorno = eRetornoFabrica.Falha
                        rf.msg = msg
                        Throw New ApplicationException("BOEvento.CriaNovoEvento: " & msg)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Only for PopulaClasse: when the previous event is a mission event and its patient's
        ''' chamado differs, according to BOMisc.Mudou, from this factory's chamado, the event is
        ''' refused. It runs after the save but inside the transaction, so the throw undoes the save
        ''' when this factory owns the transaction.
        ''' </summary>
        Private Sub ValidacaoEquipeEmOutroChamado()
            If Chamador = eChamador.PopulaClasse Then
                If Not oEventoAnterior.CodDecisao Is Nothing Then
                    Dim d As New BODecisao
                    d.Carrega(oEventoAnterior.CodDecisao.Value, oTrans, Nothing)
                    If Not d.CodPaciente Is Nothing Then
                        Dim p As New BOPaciente
                        p.Carrega(d.CodPaciente.Value, oTrans)
                        If BOEventos.EhEventoDeMissao(oEventoAnterior.Evento.Value) Then
                            If BOMisc.Mudou(p.CodChamado, oChamado?.CodChamado) Then
                                Dim msg As String = String.Format("A equipe {0} não está mais alocada a este chamado ({1}) e não pode receber eventos. Chamado atual da equipe: {2}", oEquipe?.Nome, oChamado?.CodChamado, p.CodChamado)

                                rf.retorno = eRetornoFabrica.Falha
                                rf.msg = msg
                                Throw New ApplicationException(msg)
                            End If
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' For Selecionado, frees the team previously linked to the decision, points the decision
        ''' at the new team in memory, and reloads the new team to see what LiberaEquipe changed.
        ''' Needs oUsuarioLogado, set by CriaSelecionado.
        ''' </summary>
        Private Sub TrataLiberaEquipe()
            If NovoEvento = eEventos.Selecionado Then
                If Not oDecisao Is Nothing Then
                    'libera a equipe (troca de equipe)
                    BOEquipe.LiberaEquipe(oDecisao.CodEquipe, oUsuarioLogado.CodUsuario, oTrans)

                    'vincula a equipe selecionada
                    oDecisao.CodEquipe = oEquipe.CodEquipe.Value
                End If

                'atualiza a equipe nova
                oEquipe.Carrega(oEquipe.CodEquipe.Value, oTrans)
            End If
        End Sub

        ''' <summary>
        ''' A Ciente description names the event being acknowledged by the digits it contains:
        ''' "Ciente 4521" yields "4521", so event 4521 has ErroRecebido cleared and lends its
        ''' decision to the new event. Plain "Ciente", an empty text or a text without digits skips
        ''' this.
        ''' </summary>
        Private Sub TrataCiente()
            If NovoEvento = eEventos.Ciente Then

                Dim seqConfirmado As String = Descricao

                Dim rgx As System.Text.RegularExpressions.Regex
                rgx = New System.Text.RegularExpressions.Regex("[^0-9]")
                seqConfirmado = rgx.Replace(seqConfirmado, "")

                oEventoConfirmado = New BOEvento
                If Descricao <> "Ciente" AndAlso Descricao <> "" AndAlso seqConfirmado <> "" AndAlso oEventoConfirmado.Carrega(CInt(seqConfirmado), Me.oTrans, Nothing) Then
                    oEventoConfirmado.ErroRecebido = Nothing
                    oEvento.CodDecisao = oEventoConfirmado.CodDecisao
                    oEventoConfirmado.Salva(oTrans)
                    oEventoConfirmado = Nothing
                End If
            End If
        End Sub

        ''' <summary>
        ''' A smartphone Ocorrencia whose description is a whole number links every BOClassificacao
        ''' with that Ocorrencia value to the local's chamado, skipping links that already exist;
        ''' the existence check reads outside the transaction.
        ''' </summary>
        Private Sub AvaliaObservacaoClassificada()
            If OrigemEvento = eOrigensEventos.SAPHMovel AndAlso NovoEvento = eEventos.Ocorrencia AndAlso Not oLocal Is Nothing AndAlso Not String.IsNullOrWhiteSpace(Descricao) Then
                Dim idClassificacao As Integer
                If Integer.TryParse(Descricao, idClassificacao) Then
                    Dim lClassificacao As BOClassificacao() = BOClassificacao.CarregaArray(New FiltroClassificacao With {.Ocorrencia = idClassificacao}, 0, Nothing)
                    For Each classificacao As BOClassificacao In lClassificacao
                        Dim classificacaoChamado As New BOClassificacaoChamado
                        If Not classificacaoChamado.CarregaAK1(oLocal.CodChamado, classificacao.CodClassificacao, Nothing) Then
                            classificacaoChamado.CodChamado = oLocal.CodChamado
                            classificacaoChamado.CodClassificacao = classificacao.CodClassificacao
                            classificacaoChamado.Salva(oTrans)
                        End If
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Replaces Descricao by a text derived from the event type and context. The final text is
        ''' also what TrataAndamento and GuardaNotificacao use. Branch order matters: Deslocar from
        ''' InternoTrocaDeEquipe is tested before the general Deslocar/Comunicado branch, and any
        ''' event from CriaRegulacaoAutomatica not caught earlier reaches that branch, since And
        ''' binds tighter than Or.
        ''' </summary>
        Private Sub TrataDescricao()
            'Redimensiona a descrição padrão e resolve pontos individuais
            If NovoEvento = eEventos.RemoverPaciente Then
                ' RemoverPaciente describes the local chosen in Inicializa, which for
                ' MudancaDestino is the chamado destination.
                Descricao = oLocal.ToString(oTrans)
            ElseIf NovoEvento = eEventos.Deslocando Then
                If oChamado.Motivo = eMotivo.MudancaDestino Then
                    Descricao = oLocal.ToString(oTrans)
                ElseIf oChamado.CodOrigem.HasValue Then
                    Dim origem As New BOLocal
                    If origem.Carrega(oChamado.CodOrigem.Value, oTrans, Nothing) Then
                        Descricao = origem.ToString(oTrans)
                    End If
                End If
            ElseIf NovoEvento = eEventos.NoLocal Then
                If oChamado.Motivo <> eMotivo.MudancaDestino Then
                    Descricao = oLocal.ToString(oTrans)
                ElseIf oChamado.CodOrigem.HasValue Then
                    Dim origem As New BOLocal
                    If origem.Carrega(oChamado.CodOrigem.Value, oTrans, Nothing) Then
                        Descricao = origem.ToString(oTrans)
                    End If
                End If
            ElseIf NovoEvento = eEventos.InformarIntegrantes Then
                Descricao = msgRegistroIntegrantes
            ElseIf NovoEvento = eEventos.Comunicado And Chamador = eChamador.CriaNovoEvento Then
                ' For a manual Comunicado, a MudancaDestino chamado decided as Atender reuses the
                ' description of the earlier event found by TrataDecisaoCore, when one was found.
                If oDecisao.Decisao = eDecisoes.RemocaoNecessariaEPossivel Then
                    Descricao = String.Format("{0}", BODecisoes.Valor2Texto(eDecisoes.RemocaoNecessariaEPossivel))
                Else
                    If oChamado.Motivo = eMotivo.MudancaDestino AndAlso oDecisao.Decisao.Value = eDecisoes.Atender Then
                        If Not oEventoUltimo Is Nothing Then
                            Descricao = oEventoUltimo.Descricao
                        Else
                            Descricao = oLocal.ToString(oTrans)
                        End If
                    Else
                        Descricao = oLocal.ToString(oTrans)
                    End If
                End If
            ElseIf NovoEvento = eEventos.Removendo Or NovoEvento = eEventos.NoDestino Then
                If oChamado.Motivo.Value = eMotivo.MudancaDestino Then
                    Descricao = oChamado.Destino.ToString(oTrans)
                Else
                    Descricao = oLocal.ToString(oTrans)
                End If
            ElseIf NovoEvento = eEventos.Cortesia Or NovoEvento = eEventos.EncerramentoCortesia Then
                'indicador de origem e destino
                If oChamado.CodOrigem.HasValue Then
                    Dim origem As New BOLocal
                    If origem.Carrega(oChamado.CodOrigem.Value, oTrans, Nothing) Then
                        Descricao = origem.ToString(oTrans)
                    End If
                End If
            ElseIf NovoEvento = eEventos.Ciente Then
                ' Ciente ends up as "Chamado: <code>", so the digits used by TrataCiente are not
                ' kept in the stored text.
                Descricao = String.Format("Chamado: {0}", oChamado.CodChamado)
            ElseIf NovoEvento = eEventos.Retornando Then
                If oEquipe.CodBase.HasValue Then
                    Dim oBase As New BOBase
                    If oBase.Carrega(oEquipe.CodBase.Value, oTrans) Then
                        ' Retornando shows the team's base as "BASE <name> - <address>,<number>"
                        ' when the base loads.
                        Descricao = String.Format("BASE {0} - {1},{2}", oBase.Nome, oBase.Endereco, oBase.Numeral)
                    End If
                End If
            ElseIf NovoEvento = eEventos.Selecionado Then
                Descricao = String.Format(ML.Valor("Wn.DescricaoEventoSelecionado"), oUsuarioLogado.Pessoa.Nome)
            ElseIf NovoEvento = eEventos.Ocorrencia Then

                If EquipeFA Then
                    Descricao = String.Format("F.A. {0}", Descricao)
                Else

                    ' Decided on the raw description before DescricaoOcorrencia replaces "-1" with
                    ' its text.
                    bEventoUrgencia = EhEventoOcorrenciaDeUrgencia(oEvento, Descricao)

                    If OrigemEvento = eOrigensEventos.SAPHMovel Then
                        Descricao = DescricaoOcorrencia(Descricao)
                    Else
                        Descricao = Descricao
                    End If

                    If bEventoUrgencia AndAlso OrigemEvento = eOrigensEventos.SAPHMovel Then

                        ' Urgency occurrences from the smartphone get the reception date and time
                        ' appended, taken from the already clamped event time.
                        Descricao = String.Format("{0} Recebido em {1} {2}", Descricao, _
                                           oEvento.Datahora.Value.ToShortDateString, _
                                           oEvento.Datahora.Value.ToShortTimeString)

                    End If

                End If

            ElseIf NovoEvento = eEventos.Cancelado And Chamador = eChamador.PopulaClasse Then
                'Cancelado

                If String.IsNullOrEmpty(Descricao) Then
                    ' The condition reads Atender, or (BO_Cancelado and bApoioMissao); these get
                    ' "<acionamento>: <local>", all others the RemocaoNecessariaEPossivel text.
                    If oDecisao.Decisao.Value = eDecisoes.Atender Or oDecisao.Decisao.Value = eDecisoes.BO_Cancelado And bApoioMissao Then
                        Descricao = String.Format("{0}: {1}", BOCodigoAcionamento.Valor2Texto(CType(oDecisao.CodigoAcionamento.Value, eCodigoAcionamento)), oLocal.ToString(oTrans))
                    Else
                        Descricao = String.Format("{0}", BODecisoes.Valor2Texto(eDecisoes.RemocaoNecessariaEPossivel))
                    End If
                End If
            ElseIf NovoEvento = eEventos.Deslocar And Chamador = eChamador.InternoTrocaDeEquipe Then
                Descricao = oLocal.ToString(oTrans)
            ElseIf (NovoEvento = eEventos.Deslocar Or NovoEvento = eEventos.Comunicado) And (Chamador = eChamador.PopulaClasse Or Chamador = eChamador.InternoTrocaDeEquipe) Or Chamador = eChamador.CriaRegulacaoAutomatica Then
                'Deslocamento
                If oLocal.CodHospital.HasValue OrElse oDecisao.Decisao.Value = eDecisoes.Atender Or oDecisao.Decisao.Value = eDecisoes.BO_Cancelado And bApoioMissao Then
                    ' Chosen when the local has a hospital, the decision is Atender, or it is
                    ' BO_Cancelado with bApoioMissao.
                    Descricao = String.Format("{0}: {1}", BOCodigoAcionamento.Valor2Texto(CType(oDecisao.CodigoAcionamento.Value, eCodigoAcionamento)), oLocal.ToString(oTrans))
                Else
                    Descricao = String.Format("{0}", BODecisoes.Valor2Texto(eDecisoes.RemocaoNecessariaEPossivel))
                End If
            Else
                If NovoEvento = eEventos.InicializacaoEquipe AndAlso Not oEventoAnterior Is Nothing Then
                    ' Lists the members of the previous event's team, since ListaIntegrantes reads
                    ' that event's CodEquipe.
                    Descricao = oEventoAnterior.ListaIntegrantes(oTrans)
                End If
            End If
            ' Goes through the Descricao setter, so texts over 200 characters are cut there.
            oEvento.Descricao = Descricao


        End Sub

        ''' <summary>
        ''' Response time: seconds from the decision's Deslocar to this NoLocal. The decision is
        ''' saved and reloaded so later steps read the stored values.
        ''' </summary>
        Private Sub TrataDecisaoTempoResposta()
            Dim temp As Single? = TrataDecisaoCore(eEventos.NoLocal, eEventos.Deslocar)
            If temp.HasValue Then
                oDecisao.TempoResposta = temp
                oDecisao.Salva(oTrans)
                oDecisao.Carrega(oDecisao.CodDecisao.Value, oTrans, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Travel time from Deslocando to NoLocal, or from Removendo to NoDestino; only one pair
        ''' can match a given event.
        ''' </summary>
        Private Sub TrataDecisaoTempoDeslocamento()
            Dim temp As Single? = TrataDecisaoCore(eEventos.NoLocal, eEventos.Deslocando)
            If temp.HasValue Then
                oDecisao.TempoDeslocamento = temp
                oDecisao.Salva(oTrans)
                oDecisao.Carrega(oDecisao.CodDecisao.Value, oTrans, Nothing)
            End If

            temp = TrataDecisaoCore(eEventos.NoDestino, eEventos.Removendo)
            If temp.HasValue Then
                oDecisao.TempoDeslocamento = temp
                oDecisao.Salva(oTrans)
                oDecisao.Carrega(oDecisao.CodDecisao.Value, oTrans, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Activation time from Deslocar to Comunicado, only for CriaNovoEvento; when it matches,
        ''' the Deslocar found is kept in oEventoUltimo for TrataDescricao.
        ''' </summary>
        Private Sub TrataDecisaoTempoAcionamento()
            If Chamador = eChamador.CriaNovoEvento Then
                Dim temp As Single? = TrataDecisaoCore(eEventos.Comunicado, eEventos.Deslocar)
                If temp.HasValue Then
                    oDecisao.TempoAcionamento = temp
                    oDecisao.Salva(oTrans)
                    oDecisao.Carrega(oDecisao.CodDecisao.Value, oTrans, Nothing)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Departure time from Comunicado to Deslocando.
        ''' </summary>
        Private Sub TrataDecisaoTempoPartida()
            Dim temp As Single? = TrataDecisaoCore(eEventos.Deslocando, eEventos.Comunicado)
            If temp.HasValue Then
                oDecisao.TempoPartida = temp
                oDecisao.Salva(oTrans)
                oDecisao.Carrega(oDecisao.CodDecisao.Value, oTrans, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' On-site time searched by patient rather than decision: NoLocal to Removendo, or, when
        ''' nothing matched and the decision is RemocaoNecessariaEPossivel, NoLocal to Retornando.
        ''' </summary>
        Private Sub TrataDecisaoTempoAtendimentoLocal()
            Dim temp As Single? = TrataDecisaoCore(eEventos.Removendo, eEventos.NoLocal, True)
            If temp Is Nothing AndAlso Not oDecisao Is Nothing Then
                If oDecisao.Decisao.GetValueOrDefault(0) = eDecisoes.RemocaoNecessariaEPossivel Then
                    temp = TrataDecisaoCore(eEventos.Retornando, eEventos.NoLocal, True)
                End If
            End If
            If temp.HasValue Then
                oDecisao.TempoAtendimentoLocal = temp
                oDecisao.Salva(oTrans)
                oDecisao.Carrega(oDecisao.CodDecisao.Value, oTrans, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' When the new event is e1, finds the first event e2 of the previous event's team, limited
        ''' to the previous event's decision or to the decision's patient, and returns the seconds
        ''' between the two times. Negative spans become 0. Example: Deslocar at 10:00:00 and
        ''' NoLocal at 10:12:30 give 750. For any other event it returns Nothing; a matching event
        ''' requires oEventoAnterior.
        ''' </summary>
        Private Function TrataDecisaoCore(ByVal e1 As eEventos, ByVal e2 As eEventos, Optional ByVal EventosDoPaciente As Boolean = False) As Single?
            Dim temp As Single? = Nothing
            If NovoEvento = e1 Then
                oEventoUltimo = New BOEvento
                Dim f As New FiltroEvento
                If EventosDoPaciente Then
                    f.CodPaciente = oDecisao.CodPaciente.GetValueOrDefault(0)
                Else
                    f.CodDecisao = oEventoAnterior.CodDecisao.Value
                End If
                f.CodEquipe = oEventoAnterior.CodEquipe.Value
                f.Evento = e2
                If oEventoUltimo.CarregaPrimeiroResultado(f, oTrans) Then
                    temp = CSng(Math.Max(0, Me.oEvento.Datahora.Value.Subtract(oEventoUltimo.Datahora.Value).TotalSeconds))
                Else
                    temp = Nothing
                    oEventoUltimo = Nothing
                End If
            End If
            Return temp
        End Function

        ''' <summary>
        ''' A new urgency closes the team's open urgency event with NovoEventoUrgencia as motive and
        ''' becomes the team's urgency event; the team field is saved later by AtualizaEquipe.
        ''' </summary>
        Private Sub TrataEventoDeUrgencia()
            If Chamador = eChamador.CriaNovoEvento AndAlso bEventoUrgencia Then
                If oEquipe.CodEventoUrgencia.HasValue Then
                    oEventoAnterior.FinalizaEventoUrgencia(oEquipe.CodEventoUrgencia.Value, eMotivoFimUrgencia.NovoEventoUrgencia, oEvento.Datahora.Value, oTrans)
                End If
                oEquipe.CodEventoUrgencia = Me.oEvento.CodEvento
            End If
        End Sub

        ''' <summary>
        ''' Avalia o encerramento do chamado quando a missão terminar.
        ''' </summary>
        Public Sub TrataEncerramentoChamado()
            ' Retornando ends the team's mission. A responsible team closes the chamado only when
            ' it is the single responsible team still in mission on it; otherwise nothing changes
            ' here. A non-responsible team has MissionID increased and, for Agendamento chamados,
            ' schedules the next local. MissionID is saved by AtualizaEquipe.
            If NovoEvento = eEventos.Retornando Then

                If oEquipe.EquipeResponsavel Then
                    Dim f As New FiltroEquipe
                    f.CodPaciente = oDecisao.CodPaciente
                    f.EquipeResponsavel = True
                    f.EmMissaoChamado = oChamado.CodChamado.Value

                    Dim lEquipes() As BOEquipe = BOEquipe.CarregaArray(f, 0, oTrans)
                    If lEquipes.Length = 1 AndAlso lEquipes(0).CodEquipe = oEquipe.CodEquipe.Value Then 'Só uma equipe responsável e é a própria.
                        oEquipe.MissionID = oEquipe.MissionID.Value + 1
                        oEventoAnterior.EncerraChamado(oTrans)
                    End If 'Caso contrário, outras equipes ainda estão em uma missão que pode estar em andamento, do mesmo chamado.
                Else
                    oEquipe.MissionID = oEquipe.MissionID.Value + 1
                    If oEquipe.CodEvento.HasValue Then
                        If oChamado.Motivo.Value = eMotivo.Agendamento Then
                            oEventoAnterior.AvaliaAgendamento(oEventoAnterior.Decisao.Local, oTrans)
                        End If
                    End If

                End If

            End If
        End Sub

        ''' <summary>
        ''' Moves the chamado to NoLocal or Missao for the listed events. Other events leave the
        ''' situation as is, but the chamado is still saved and reloaded.
        ''' </summary>
        Private Sub TrataChamado()
            'muda o status do chamado conforme o evento
            If Chamador = eChamador.CriaNovoEvento AndAlso Not oChamado Is Nothing Then
                Select Case NovoEvento
                    Case eEventos.NoLocal
                        oChamado.Situacao = eSituacaoChamado.NoLocal
                    Case eEventos.Comunicado, eEventos.Deslocando, eEventos.Removendo, eEventos.NoDestino, eEventos.Cortesia, eEventos.RemoverPaciente
                        oChamado.Situacao = eSituacaoChamado.Missao
                End Select

                oChamado.Salva(oTrans)
                oChamado.Carrega(oChamado.CodChamado.Value, oTrans, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Writes the chamado's andamento with team, event and time for CriaNovoEvento and
        ''' CriaOcorrencia, except for Ciente. It is saved for mission events, for Retornando when
        ''' an andamento row exists, and for F.A. occurrences when a row exists.
        ''' </summary>
        Private Sub TrataAndamento()
            If {eChamador.CriaNovoEvento, eChamador.CriaOcorrencia}.Contains(Chamador) AndAlso Not oChamado Is Nothing And NovoEvento <> eEventos.Ciente Then
                Dim oAndamento As New BOAndamento
                oAndamento.CarregaAK1(oChamado.CodChamado, oTrans)
                oAndamento.Situacao = oChamado.Situacao
                oAndamento.Equipe = oEquipe.Nome
                oAndamento.Evento = BOEventos.Valor2Texto(NovoEvento)
                oAndamento.DescEvento = Descricao
                oAndamento.HorarioEvento = oEvento.Datahora
                Dim quantidadeEquipes As Integer = BOAndamento.ContarEquipesAtivasNoChamado(oChamado.CodChamado.Value, oTrans)
                ' A negative count from ContarEquipesAtivasNoChamado is stored as 0.
                oAndamento.NrEquipes = If(quantidadeEquipes > 0, quantidadeEquipes, 0)

                If BOEventos.EhEventoDeMissao(NovoEvento) Or NovoEvento = eEventos.Retornando And oAndamento.CodAndamento.HasValue Or _
                        NovoEvento = eEventos.Ocorrencia And oAndamento.CodAndamento.HasValue And EquipeFA Then

                    oAndamento.Salva(oTrans)
                    oAndamento.Carrega(oAndamento.CodAndamento.Value, oTrans, False)

                End If
            End If
        End Sub

        ''' <summary>
        ''' On a manual NoLocal with AtivarGPS on, copies the vehicle's last GPS position to the
        ''' chamado origin when the reading is less than 3 minutes older than the event. Example:
        ''' event 10:05 with reading 10:03 updates, reading 10:01 does not. Every outcome is logged,
        ''' and any exception is logged and swallowed so GPS never stops the event.
        ''' </summary>
        Private Sub TrataUtilizarModuloGPS()
            'Tem que fazer após chegada
            Try
                If NovoEvento = eEventos.NoLocal AndAlso _
                        OrigemEvento <> eOrigensEventos.CercaEletronica AndAlso _
                        OrigemEvento <> eOrigensEventos.Automacao Then
                    Dim oParam As New BOParametro
                    Dim ativarGPS As Boolean = False
                    If oParam.CarregaAK1(eParametros.AtivarGPS, Nothing, oTrans) Then
                        ativarGPS = oParam.ValorBit.Value
                    Else
                        ativarGPS = False
                    End If
                    If ativarGPS Then
                        Dim oGPSUltLeitura As New BOGpsUltLeitura
                        oVeiculo = New BOVeiculo
                        oVeiculo.Carrega(oEquipe.CodVeiculo.Value, oTrans)
                        If Not oVeiculo Is Nothing Then
                            If oVeiculo.GPSId <> String.Empty Then
                                If oGPSUltLeitura.CarregaAK1(oVeiculo.GPSId, Nothing) Then
                                    If oGPSUltLeitura.GpsDado.GpsDh.HasValue Then
                                        If (Me.oEvento.Datahora.Value).Subtract(oGPSUltLeitura.GpsDado.GpsDh.Value).TotalMinutes < 3 Then
                                            BOLocal.UpdateGPS(oChamado.CodOrigem.Value, _
                                                                        oGPSUltLeitura.GpsDado.GpsLat, _
                                                                        oGPSUltLeitura.GpsDado.GpsLong, _
                                                                        eGPSSituacao.AtualizadoEquipeNoLocal, _
                                                                        eGPSQualidade.Equipe, _
                                                                        oTrans, _
                                                                        eDatabases.Producao)
                                            BOUtil.EventMsg(String.Format("BOEvento.CriaNovoEvento: GPS no Local Atualizado para o Chamado: {0} Pela Equipe: {1} GPS.Dh: {2} oEvento.Datahora: {3}", oChamado.CodChamado, oEventoAnterior.CodEquipe, oGPSUltLeitura.GpsDado.GpsDh.ToString, oEvento.Datahora.ToString), EventLogEntryType.Information, BOUtil.eEventID.GPS_AtualizacaoNoLocal)
                                        Else
                                            BOUtil.EventMsg(String.Format("BOEvento.CriaNovoEvento: GPS no Local NÃO ATUALIZADO para o Chamado: {0} Pela Equipe: {1} GPS.Dh: {2} oEvento.Datahora: {3}", oChamado.CodChamado, oEventoAnterior.CodEquipe, oGPSUltLeitura.GpsDado.GpsDh.ToString, oEvento.Datahora.ToString), EventLogEntryType.Information, BOUtil.eEventID.GPS_AtualizacaoNoLocal)
                                        End If
                                    Else
                                        BOUtil.EventMsg(String.Format("BOEvento.CriaNovoEvento: GPS no Local NÃO ATUALIZADO para o Chamado: {0} Pela Equipe: {1} oEvento.Datahora: {2}", oChamado.CodChamado, oEventoAnterior.CodEquipe, oEvento.Datahora.ToString), EventLogEntryType.Information, BOUtil.eEventID.GPS_AtualizacaoNoLocal)
                                    End If
                                Else
                                    'Não existe o GPS ID
                                    BOUtil.EventMsg(String.Format("BOEvento.CriaNovoEvento: GPS no Local NÃO ATUALIZADO para o Chamado: {0} Pela Equipe: {1} oEvento.Datahora: {2}", oChamado.CodChamado, oEventoAnterior.CodEquipe, oEvento.Datahora.ToString), EventLogEntryType.Information, BOUtil.eEventID.GPS_AtualizacaoNoLocal)
                                End If
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                BOUtil.EventMsg(String.Format("BOEvento.CriaNovoEvento: GPS no Local NÃO ATUALIZADO para o Chamado: {0} Pela Equipe: {1} oEvento.Datahora: {2}{3}{4}", _
                                              oChamado.CodChamado, oEventoAnterior.CodEquipe, _
                                              oEvento.Datahora.ToString, _
                                              vbNewLine, _
                                              ex.ToString), _
                                EventLogEntryType.Error, _
                                BOUtil.eEventID.GPS_BaseIndisponivelOuErro)
            End Try
        End Sub

        ''' <summary>
        ''' Moves the team to the new event. Selecionado records the reservation; other events clear
        ''' it, except a plain Ocorrencia. The team's current event advances only when the new event
        ''' is not earlier than the previous one and is not a plain Ocorrencia, so a late event
        ''' timed 09:58 after one at 10:00 is stored but does not become current.
        ''' </summary>
        Private Sub AtualizaEquipe()
            If NovoEvento = eEventos.Selecionado Then
                oEquipe.CodEventoSelecao = NewCodEvento
            Else
                If Not (NovoEvento = eEventos.Ocorrencia And Not EquipeFA And Not NovaEquipe.HasValue) Then
                    oEquipe.CodEventoSelecao = Nothing
                End If
                If Not oEventoAnterior Is Nothing Then
                    If oEvento.Datahora.Value >= oEventoAnterior.Datahora.Value Then
                        If oEvento.Evento <> eEventos.Ocorrencia OrElse _
                            (EquipeFA AndAlso oEvento.Evento = eEventos.Ocorrencia) Then oEquipe.CodEvento = oEvento.CodEvento
                    End If
                Else
                    If oEvento.Evento <> eEventos.Ocorrencia OrElse _
                        (EquipeFA AndAlso oEvento.Evento = eEventos.Ocorrencia) Then oEquipe.CodEvento = oEvento.CodEvento
                End If
            End If

            ' Any event other than an Ocorrencia makes the team Operacional, unless it is
            ' Regulador; an F.A. occurrence then sets ForaDeAcao.
            If oEvento.Evento.Value <> eEventos.Ocorrencia And oEquipe.Situacao.Value <> eSituacaoEquipe.Regulador Then
                oEquipe.Situacao = eSituacaoEquipe.Operacional
            End If

            If EquipeFA Then
                oEquipe.Situacao = eSituacaoEquipe.ForaDeAcao
            End If

            oEquipe.DescricaoEvento = BOEventos.EscreveEquipesDescricaoEvento(oEvento.Datahora.Value, oEvento.Evento.Value, oEvento.Descricao, oEquipe.DescricaoEvento)
            ' The history flag is turned off before the save, and
            ' EVTADOR.Torvilia.ControleRestricao.AvaliaEvento runs first so its effects on the
            ' team are saved with it.
            oEquipe.SalvarHistorico = False
            EVTADOR.Torvilia.ControleRestricao.AvaliaEvento(oEquipe, oEvento, oTrans)
            oEquipe.Salva(oTrans)
            oEquipe.Carrega(oEquipe.CodEquipe.Value, oTrans)
        End Sub

        ''' <summary>
        ''' Moves the decision to NovaEquipe. The new team must be Operacional (no situation counts
        ''' as ForaDeAcao), not in mission and not reserved. It then receives Deslocar unless its
        ''' type is Ambulatorial and gets MissionID increased. The old team is stood down unless
        ''' EquipeFA, and the decision's InfoEquipe rows are regenerated for the new team.
        ''' </summary>
        Private Sub TrataTrocaEquipe()
            If NovaEquipe.HasValue Then
                'carrega a nova equipe, cancela e cria evento de deslocamento    
                oEquipeNova = New BOEquipe
                oEquipeNova.Carrega(NovaEquipe.Value, oTrans)
                If oEquipeNova.Situacao.GetValueOrDefault(eSituacaoEquipe.ForaDeAcao) <> eSituacaoEquipe.Operacional Then
                    Dim erro As String = ML.Valor("wErroTrocaEquipeNaoOperacional")
                    rf.msg = String.Format(erro, oEquipeNova.Nome, BOSituacaoEquipe.Valor2Texto(CType(oEquipeNova.Situacao.GetValueOrDefault(eSituacaoEquipe.ForaDeAcao), eSituacaoEquipe)), vbNewLine, oEquipe.Nome, Descricao)

                    rf.retorno = eRetornoFabrica.Falha
                    Throw New ApplicationException(rf.msg)

                ElseIf BOEventos.EhEventoDeMissao(oEquipeNova.Evento.Evento.Value) Then
                    Dim erro As String = ML.Valor("wErroTrocaEquipeMissao")
                    rf.msg = String.Format(erro, oEquipeNova.Nome, BOEventos.Valor2Texto(oEquipeNova.Evento.Evento.Value), vbNewLine, oEquipe.Nome, Descricao)

                    rf.retorno = eRetornoFabrica.Falha
                    Throw New ApplicationException(rf.msg)

                ElseIf Not oEquipeNova.EventoSelecao.Evento Is Nothing Then
                    rf.msg = String.Format(ML.Valor("wErroTrocaEquipeSelecionado"), oEquipeNova.Nome, vbNewLine, oEquipe.Nome, Descricao)
                    rf.retorno = eRetornoFabrica.Falha
                    Throw New ApplicationException(rf.msg)
                Else
                    Dim ofabrica As New FabricaDeEventos
                    If Not oEquipeNova.TipoEquipe.Ambulatorial.HasValue OrElse Not oEquipeNova.TipoEquipe.Ambulatorial.Value Then
                        ' Runs as InternoTrocaDeEquipe, the Chamador that lets Deslocar pass
                        ' ValidacaoEvento without a reservation.
                        ofabrica.CriaDeslocar(Solicitante, oEquipeNova, oDecisao, iCodUsuario, OrigemEvento, , , , eChamador.InternoTrocaDeEquipe, oTrans, Notifiers)
                    End If

                    oEquipeNova.MissionID = oEquipeNova.MissionID.Value + 1
                    oEquipeNova.Salva(oTrans)
                    oEquipeNova.Carrega(oEquipeNova.CodEquipe.Value, oTrans)

                    'cancela a evento da equipe antiga
                    ofabrica = New FabricaDeEventos
                    If Not EquipeFA Then
                        ' Retornando is used unless UtilizarTRUEMessage is True and the old team's
                        ' current event is not Deslocar; in that case Cancelado is used.
                        If Not UtilizarTRUEMessage.HasValue OrElse Not UtilizarTRUEMessage.Value OrElse oEquipe.Evento.Evento = eEventos.Deslocar Then
                            ofabrica.CriaRetornando(Solicitante, oEquipe, iCodUsuario, OrigemEvento, eChamador.InternoTrocaDeEquipe, oTrans, Notifiers)
                        Else
                            ofabrica.CriaCancelado(Solicitante, oEquipe, iCodUsuario, Nothing, OrigemEvento, Descricao, eChamador.InternoTrocaDeEquipe, oTrans, Notifiers)
                        End If
                    End If


                    oDecisao.CodEquipe = oEquipeNova.CodEquipe
                    oDecisao.Salva(oTrans)
                    oDecisao.Carrega(oDecisao.CodDecisao.Value, oTrans, Nothing)
                    'recupera as informações da equipe antiga
                    If oEventoAnterior.CodDecisao.HasValue Then
                        Dim f As New FiltroInfoEquipe
                        f.CodDecisao = oDecisao.CodDecisao
                        f.Equipe = oEquipeNova.Nome
                        ' The rows to remove are read outside the transaction and removed inside
                        ' it, before GeraDadosDecisao rebuilds them.
                        BOInfoEquipe.CarregaArray(f, 0, Nothing, eDatabases.Producao).ToList().ForEach(Sub(l) l.Remove(oTrans))
                        BOInfoEquipe.GeraDadosDecisao(oDecisao.CodDecisao.Value, oDecisao.CodEquipe.Value, iCodUsuario.Value, oTrans)
                    End If

                    If oEquipeNova.TipoEquipe.Ambulatorial Then
                        BODecisao.FinalizaPaciente(oDecisao, iCodUsuario.Value, oChamado.CodChamado.Value, oTrans)
                    End If

                End If
            End If
        End Sub

        ''' <summary>
        ''' Queues a notification for this event with its final description; EnviaNotificacoes later
        ''' keeps one per team.
        ''' </summary>
        Private Sub GuardaNotificacao()
            'Notificações
            Dim n As New Notifier
            n.CodEvento = NewCodEvento
            n.Msg = Descricao
            n.Equipe = oEquipe
            Notifiers.Add(n)
        End Sub

        ''' <summary>
        ''' Creates follow-up events through new factories that share oTrans and Notifiers, so they
        ''' commit with this event and never notify on their own. They run after AtualizaEquipe, so
        ''' their previous event is the one just created.
        ''' </summary>
        Private Sub EncaminhaEventoSeguinte()
            'Caso haja um próximo evento, editar/salvar e Criar o próximo evento
            Select Case NovoEvento
                Case eEventos.Deslocar
                    Dim oParametro As New BOParametro
                    Dim paraOPainel As Boolean = False
                    If Chamador = eChamador.PopulaClasse OrElse Chamador = eChamador.InternoTrocaDeEquipe Then
                        If oParametro.CarregaAK1(eParametros.ComunicarTodaOcorrenciaParaPainel, Nothing, Nothing) AndAlso oParametro.ValorBit Then
                            paraOPainel = True
                        End If
                    End If
                    ' Comunicado follows automatically in two cases. One is when
                    ' ComunicarTodaOcorrenciaParaPainel is on, which is checked only for
                    ' PopulaClasse or InternoTrocaDeEquipe. The other is when the decision's
                    ' CodUsuario equals eUsuariosEspeciais.SelecionadoCentral.
                    If paraOPainel OrElse oDecisao.CodUsuario = eUsuariosEspeciais.SelecionadoCentral Then
                        Dim ofabrica As New FabricaDeEventos
                        ' The Comunicado gets no decision, so its Inicializa takes it from the
                        ' team's current event, which is the Deslocar just saved.
                        ofabrica.CriaComunicado(Solicitante, oEquipe, Nothing, iCodUsuario, OrigemEvento, Nothing, bApoioMissao, Descricao, Chamador, oTrans, Notifiers)
                    End If
                Case eEventos.NoLocal
                    If Not oChamado Is Nothing Then
                        If oChamado.Motivo.Value = eMotivo.MudancaDestino Then
                            Dim ofabrica As New FabricaDeEventos
                            'Ao chegar ao local do serviço aciona o andamento 'remover paciente', dessa forma altera o chamado com apenas um evento e não dois.
                            ofabrica.CriaRemoverPacienteTransporte(Solicitante, oEquipe, iCodUsuario, OrigemEvento, eChamador.Indiferente, DataHoraExt.AddMilliseconds(100), oTrans, Notifiers)
                        End If
                    End If
                Case eEventos.TempoEstimado, eEventos.Abastecimento, eEventos.QuilometragemEstimada
                    'Cria evento em rota
                    If oEquipe.Situacao.Value <> eSituacaoEquipe.Regulador Then
                        Dim ofabrica As New FabricaDeEventos
                        ' Estimated time, refuelling and estimated distance are followed by EmRota
                        ' unless the team is Regulador.
                        ofabrica.Cria(Solicitante, oEquipe, iCodUsuario, OrigemEvento, eEventos.EmRota, , , , , , Nothing, Nothing, Nothing, oTrans, Notifiers)
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Comunica evento para o destinatário quando existir parâmetro habilitado
        ''' </summary>
        Private Sub SolicitaEnvioBoletim()
            ' Queues a bulletin e-mail when the event is in EventosEnvioBoletim and in the
            ' comma-separated code list of BoletimAPHEventosEnvioEmail, and the decision's
            ' destination hospital has e-mails. A non-numeric entry in that parameter makes
            ' Integer.Parse throw, failing the whole event.
            If BOEventos.EventosEnvioBoletim().Contains(NovoEvento) Then
                Dim valor As String = BOParametro.ExtraiValorString(eParametros.BoletimAPHEventosEnvioEmail, Nothing, Nothing)
                If Not String.IsNullOrWhiteSpace(valor) Then
                    Dim emails As List(Of String) = valor.Split(","c).ToList
                    ' Despite its name, emails holds event codes here; they are compared with the
                    ' new event code.
                    If emails.ConvertAll(Of Integer)(Function(x) Integer.Parse(x)).Contains(NovoEvento) Then
                        If oDecisao.CodHospitalDestino.HasValue Then
                            Dim oHospital As New BOHospital
                            If oHospital.Carrega(oDecisao.CodHospitalDestino.Value, oTrans) AndAlso Not String.IsNullOrEmpty(oHospital.Emails) Then
                                Dim oBoletimEnvio As New BOBoletimEnvio
                                oBoletimEnvio.CodEvento = NewCodEvento
                                oBoletimEnvio.CodHospital = oHospital.CodHospital
                                oBoletimEnvio.CodPaciente = oDecisao.CodPaciente
                                oBoletimEnvio.EmailDestino = oHospital.Emails
                                oBoletimEnvio.Erros = 0
                                oBoletimEnvio.HorarioRegistro = oEvento.DatahoraBanco
                                oBoletimEnvio.Horario = oEvento.DatahoraBanco
                                oBoletimEnvio.Situacao = eBoletimSituacaoEnvio.AguardandoEnvio
                                oBoletimEnvio.Salva(oTrans)
                            End If
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Commits only a transaction this factory opened, then clears oTrans so the catch in
        ''' Processa cannot roll back what is already committed.
        ''' </summary>
        Private Sub FinalizaTransacao()
            If Not bTExterna Then
                DBControl.FinalizaTransacao(oTrans, True)
                bFezTransacao = True
                oTrans = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Notifies only when a Solicitante exists, the event was saved and this factory made the
        ''' commit; a chained factory therefore leaves notification to the outermost one.
        ''' </summary>
        Private Sub NotificaEventos()
            If Not Solicitante Is Nothing And NewCodEvento <> 0 And bFezTransacao Then
                EnviaNotificacoes()
            End If
        End Sub

        ''' <summary>
        ''' Keeps one notification per team, the one with the highest CodEvento, then hands the
        ''' factory to the Solicitante. Teams are dictionary keys, compared as BOEquipe's own
        ''' equality defines. Example: notifications 101 and 102 for the same team leave only 102.
        ''' </summary>
        Public Sub EnviaNotificacoes()
            'Retirar as duplicidades daquilo que vai ser notificado. Dá prioridade tudo que é mais recente.

            If Not Solicitante Is Nothing Then

                Dim dicioNot As New Dictionary(Of BOEquipe, Notifier)
                For Each notificacao In Notifiers
                    If dicioNot.ContainsKey(notificacao.Equipe) Then
                        If dicioNot(notificacao.Equipe).CodEvento < notificacao.CodEvento Then
                            dicioNot(notificacao.Equipe) = notificacao
                        End If
                    Else
                        dicioNot.Add(notificacao.Equipe, notificacao)
                    End If
                Next
                Notifiers.Clear()
                For Each notificacao In dicioNot
                    Notifiers.Add(notificacao.Value)
                Next

                Solicitante.Notifica(Me)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Identifies which path asked for the event; the factory steps test it to choose validations,
    ''' descriptions and side effects.
    ''' </summary>
    Public Enum eChamador
        Indiferente = 0
        CriaNovoEvento = 1
        CriaOcorrencia = 2
        PopulaClasse = 3
        CriaEventoSelecao = 4
        CriaRegulacaoAutomatica = 5
        InternoTrocaDeEquipe = 6
        GeradorChamadoEquipe = 7
    End Enum

End Class
