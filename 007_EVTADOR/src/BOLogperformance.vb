' Measures how long a named process takes for a user and session, and saves the measurement as a
' performance log record through DBLogperformance. The parameterized constructor stamps the start
' time, machine name and session, and looks up the process to learn whether it should be logged.
' IniciaPausa, FinalizaPausa and EncerraPausas accumulate paused time under a per-instance lock.
' When the shared HabilitaLogs switch is on, MarcarFinalProcesso subtracts that paused time from
' the current time to set the end, then saves on a background thread. The Usuario and Processo
' properties lazily load related objects and reload them when the stored codes change.
Imports System.Data

Public Class BOLogperformance
#Region " CAMPOS "
    ''' <summary>
    ''' Process-wide switch shared by all instances. While it is False, MarcarFinalProcesso does
    ''' nothing, so no measurement is ever saved.
    ''' </summary>
    Public Shared HabilitaLogs As Boolean = False
    ''' <summary>
    ''' Database choice copied into the lazily created BOUsuario and BOProcesso before they load.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Public Property CurrentDB As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

#End Region

#Region " CLÁUSULAS DE PROPRIEDADES "

    Protected Friend _Cod As System.Nullable(Of Integer)
    Protected Friend _CodUsuario As System.Nullable(Of Integer)
    Protected Friend _refCodUsuario As BOUsuario
    Protected Friend _Codprocesso As System.Nullable(Of Integer)
    Protected Friend _refCodprocesso As BOProcesso
    Protected Friend _Datahorafinal As System.Nullable(Of DateTime)
    Protected Friend _Datahorainicial As System.Nullable(Of DateTime)
    Protected Friend _Equipamento As String
    ''' <summary>
    ''' Set from the process's own Logar flag in the constructor. When False, Salva returns without
    ''' checking or saving anything.
    ''' </summary>
    Protected Friend _Logar As Boolean
    Protected Friend _Sessao As System.Nullable(Of Integer)

    ''' <summary>
    ''' Start times of the currently open pauses, outermost first. Pauses may nest, and only closing
    ''' the outermost one adds time to _tempoPausa.
    ''' </summary>
    Private _pausas As List(Of DateTime) = New List(Of DateTime)
    ''' <summary>
    ''' Total paused time so far, which MarcarFinalProcesso subtracts from the end time.
    ''' </summary>
    Private _tempoPausa As TimeSpan = New TimeSpan(0)

#End Region

#Region " PROPRIEDADES DE DADOS "

    Public Property Cod() As System.Nullable(Of Integer)
        Get
            Return Me._Cod
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            Me._Cod = Value
        End Set
    End Property

    Public Property CodUsuario() As System.Nullable(Of Integer)
        Get
            Return Me._CodUsuario
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            Me._CodUsuario = Value
        End Set
    End Property

    ''' <summary>
    ''' Keeps one cached BOUsuario and reloads it when there is no cache, when CodUsuario or the
    ''' cached user's code is empty, or when the two codes differ. For example, with a cached user 5
    ''' and CodUsuario 5 the cache is returned as is; after CodUsuario becomes 7, the same object is
    ''' reloaded with Carrega(7). With no CodUsuario, a fresh empty BOUsuario is returned.
    ''' </summary>
    Public ReadOnly Property Usuario As BOUsuario
        Get
            Dim LoadNewUsuario As Boolean = False

            If _refCodUsuario Is Nothing Then
                _refCodUsuario = New BOUsuario()
                _refCodUsuario.CurrentDB = _DefaultDB
                LoadNewUsuario = True
            End If

            If Not LoadNewUsuario And Not _CodUsuario.HasValue Then
                LoadNewUsuario = True
            End If

            If Not LoadNewUsuario And Not _refCodUsuario.CodUsuario.HasValue Then
                LoadNewUsuario = True
            End If

            If Not LoadNewUsuario Then
                If _refCodUsuario.CodUsuario.Value <> _CodUsuario.Value Then
                    LoadNewUsuario = True
                End If
            End If

            If LoadNewUsuario Then
                If Not _CodUsuario.HasValue Then
                    _refCodUsuario = New BOUsuario()
                    _refCodUsuario.CurrentDB = _DefaultDB
                Else
                    _refCodUsuario.CurrentDB = _DefaultDB
                    _refCodUsuario.Carrega(_CodUsuario.Value)
                End If
            End If

            Return _refCodUsuario
        End Get
    End Property

    Public Property Codprocesso() As System.Nullable(Of Integer)
        Get
            Return Me._Codprocesso
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            Me._Codprocesso = Value
        End Set
    End Property

    ''' <summary>
    ''' Follows the same caching rule as Usuario, comparing the cached process's Cod with
    ''' Codprocesso. The object is returned whatever Carrega reports.
    ''' </summary>
    Public ReadOnly Property Processo As BOProcesso
        Get
            Dim LoadNewProcesso As Boolean = False

            If _refCodprocesso Is Nothing Then
                _refCodprocesso = New BOProcesso()
                _refCodprocesso.CurrentDB = _DefaultDB
                LoadNewProcesso = True
            End If

            If Not LoadNewProcesso And Not _Codprocesso.HasValue Then
                LoadNewProcesso = True
            End If

            If Not LoadNewProcesso And Not _refCodprocesso.Cod.HasValue Then
                LoadNewProcesso = True
            End If

            If Not LoadNewProcesso Then
                If _refCodprocesso.Cod.Value <> _Codprocesso.Value Then
                    LoadNewProcesso = True
                End If
            End If

            If LoadNewProcesso Then
                If Not _Codprocesso.HasValue Then
                    _refCodprocesso = New BOProcesso()
                    _refCodprocesso.CurrentDB = _DefaultDB
                Else
                    _refCodprocesso.CurrentDB = _DefaultDB
                    _refCodprocesso.Carrega(_Codprocesso.Value)
                End If
            End If

            Return _refCodprocesso
        End Get
    End Property

    Public Property Datahorafinal() As System.Nullable(Of DateTime)
        Get
            Return Me._Datahorafinal
        End Get
        Set(ByVal Value As System.Nullable(Of DateTime))
            Me._Datahorafinal = Value
        End Set
    End Property

    Public Property Datahorainicial() As System.Nullable(Of DateTime)
        Get
            Return Me._Datahorainicial
        End Get
        Set(ByVal Value As System.Nullable(Of DateTime))
            Me._Datahorainicial = Value
        End Set
    End Property

    Public Property Equipamento() As String
        Get
            Return Me._Equipamento
        End Get
        Set(ByVal Value As String)
            ' Values over 1000 characters are rejected with a localized message naming the column,
            ' the limit and the value, and the field keeps its old value.
            If Value.Length > 1000 Then
                Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmLogperformancesColEquipamento"), "1000", Value))
            End If
            Me._Equipamento = Value
        End Set
    End Property


    Public Property Logar() As Boolean
        Get
            Return Me._Logar
        End Get
        Set(ByVal Value As Boolean)
            Me._Logar = Value
        End Set
    End Property

    Public Property Sessao() As System.Nullable(Of Integer)
        Get
            Return Me._Sessao
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            Me._Sessao = Value
        End Set
    End Property

    ''' <summary>
    ''' Derived from the stored start and end, and any assignment is discarded. Reading it before
    ''' both are set throws InvalidOperationException from Nullable.Value. For example, a start of
    ''' 10:00:00 and an end of 10:00:48 give 48000.
    ''' </summary>
    Public Property Miliseguntos() As System.Nullable(Of Long)
        Get
            Return CLng(Me._Datahorafinal.Value.Subtract(Me._Datahorainicial.Value).TotalMilliseconds)
        End Get
        Set(value As System.Nullable(Of Long))
            ' Faz nada
        End Set
    End Property

#End Region

#Region " ZERA OBJETO "

    ''' <summary>
    ''' Clears the record fields, the cached related objects and the pause state. _Logar and the
    ''' database choice keep their values.
    ''' </summary>
    Protected Sub ZeraObjeto()
        Me._Cod = Nothing
        Me._CodUsuario = Nothing
        Me._refCodUsuario = Nothing
        Me._Codprocesso = Nothing
        Me._refCodprocesso = Nothing
        Me._Datahorafinal = Nothing
        Me._Datahorainicial = Nothing
        Me._Equipamento = String.Empty
        Me._Sessao = Nothing
        _pausas = New List(Of DateTime)
        _tempoPausa = New TimeSpan(0)
    End Sub

#End Region

    Protected Function Carrega( _
        ByVal Cod As Integer _
         , Optional ByVal Trans As Object = Nothing _
    ) As Boolean
        Dim retorno As Boolean

        retorno = DBLogperformance.Carrega( _
            Me _
             , Cod _
             , Trans _
        )

        ' Dropping the cached user and process after the load makes Usuario and Processo reload
        ' against whatever codes DBLogperformance.Carrega put in the fields.
        Me._refCodUsuario = Nothing
        Me._refCodprocesso = Nothing

        Return retorno

    End Function

#Region " CARREGA ARRAY "

    Public Shared Function CarregaArray( _
        ByVal Filtro As FiltroLogperformance _
         , Optional ByVal nMaxReg As Integer = 0 _
        , Optional ByVal Trans As Object = Nothing _
    ) As BOLogperformance()

        Return DBLogperformance.CarregaArray( _
             Filtro _
             , nMaxReg _
             , Trans _
        )

    End Function

#End Region

#Region " CARREGA DT "

    Public Shared Function CarregaArrayAgrupado( _
        ByVal Filtro As FiltroLogperformance _
        , Optional ByVal Trans As Object = Nothing _
    ) As DataTable

        Return DBLogperformance.CarregaArrayAgrupado( _
            Filtro _
             , Trans _
        )

    End Function


    Public Shared Function CarregaComputadores( _
        Optional ByVal Trans As Object = Nothing _
    ) As DataTable

        Return DBLogperformance.CarregaComputadores(Trans)

    End Function
#End Region

#Region " SALVA OBJETO "

    ''' <summary>
    ''' Runs only when _Logar is True. Then CodUsuario, Codprocesso, Datahorainicial and Sessao are
    ''' required, while Datahorafinal is not checked here.
    ''' </summary>
    Protected Sub Salva( _
        Optional ByVal Trans As Object = Nothing _
    )
        If Me._Logar Then

            If Not Me._CodUsuario.HasValue Then
                Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmLogperformancesColCod_Usuario")))
            End If

            If Not Me._Codprocesso.HasValue Then
                Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmLogperformancesColCodProcesso")))
            End If

            If Not Me._Datahorainicial.HasValue Then
                Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmLogperformancesColDataHoraInicial")))
            End If


            If Not Me._Sessao.HasValue Then
                Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmLogperformancesColSessao")))
            End If

            DBLogperformance.Salva(Me, Trans)
        End If
    End Sub
#End Region

#Region " REMOVE OBJETO "

    Protected Sub Remove( _
        Optional ByVal Trans As Object = Nothing _
    )

        If Not Me._Cod.HasValue Then
            Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), TeldeRex.ML.Valor("TabLOGPERFORMANCESingular").ToLower))
        End If

        DBLogperformance.Remove(Me, Trans)

    End Sub

#End Region

#Region " IniciaPausa "
    Public Sub IniciaPausa()

        SyncLock syncObj
            _pausas.Add(Now())
        End SyncLock

    End Sub
#End Region


#Region " FinalizaPausa "
    ''' <summary>
    ''' Closes the innermost open pause, and adds the time since the outermost start only when it is
    ''' the last one left. For example, pauses opened at 10:00:00 and 10:00:05 and closed at
    ''' 10:00:08 and 10:00:12 add 12 seconds in total: the first close adds nothing. With no open
    ''' pause the method does nothing.
    ''' </summary>
    Public Sub FinalizaPausa()

        SyncLock syncObj
            If _pausas.Count > 0 Then

                If _pausas.Count = 1 Then
                    _tempoPausa = _tempoPausa.Add(Now.Subtract(_pausas(0)))
                End If

                _pausas.RemoveAt(_pausas.Count - 1)

            End If
        End SyncLock
    End Sub
#End Region

#Region " EncerraPausas "
    ''' <summary>
    ''' Closes all open pauses at once, adding the time since the outermost start however deep the
    ''' nesting. With none open, the total stays unchanged.
    ''' </summary>
    Public Sub EncerraPausas()

        SyncLock syncObj
            If _pausas.Count > 0 Then

                _tempoPausa = _tempoPausa.Add(Now.Subtract(_pausas(0)))
                _pausas.Clear()

            End If
        End SyncLock
    End Sub
#End Region

    ''' <summary>
    ''' A saving thread starts only when a process code is known. As a background thread it does not
    ''' keep the application running, so a save still in progress can be cut off when the
    ''' application exits.
    ''' </summary>
    Protected Sub GravarFinalProcesso()
        If Codprocesso.HasValue Then
            Dim tarefa As New System.Threading.Thread(AddressOf ExecutarSalvarAsync) With {.IsBackground = True}
            tarefa.Start(Me)
        End If
    End Sub

    ''' <summary>
    ''' For example, a process started at 10:00:00 with 12 seconds paused and marked at 10:01:00
    ''' gets an end of 10:00:48, so Miliseguntos reports 48000 of active time. Pauses are closed
    ''' first so that an open pause is still counted.
    ''' </summary>
    Public Sub MarcarFinalProcesso()
        If HabilitaLogs Then
            Me.EncerraPausas()
            _Datahorafinal = DateTime.Now.Subtract(_tempoPausa)
            Me.GravarFinalProcesso()
        End If
    End Sub

#Region " Construtores "
    Public Sub New()
        ' Faz nada
    End Sub

    Public Sub New(theProcesso As String, theCodUsuario As Integer, theSessao As Integer)
        Dim ObjProcesso As BOProcesso

        ObjProcesso = BOProcesso.GetID(theProcesso)
        Me.CodUsuario = theCodUsuario

        ' If the process name is not found, a warning event is written, Codprocesso stays empty
        ' and _Logar stays False, so the later save is skipped. When the process is found, its
        ' Logar must hold a value, because .Value is read.
        If ObjProcesso IsNot Nothing Then
            Me.Codprocesso = ObjProcesso.Cod
            Me._Logar = ObjProcesso.Logar.Value
        Else
            BOUtil.EventMsg(String.Format("ERRO!!! PROCESSO DE PERFORMANCE NÃO CADASTRADO: '{0}'!", theProcesso), EventLogEntryType.Warning, BOUtil.eEventID.LogGravarExcecao)
        End If

        Me._Datahorainicial = DateTime.Now
        ' Writes the field directly, so the 1000-character check in the setter is not applied.
        ' COMPUTERNAME is set by Windows only; elsewhere the machine name stands for it.
        Me._Equipamento = If(System.Environment.GetEnvironmentVariable("COMPUTERNAME"), System.Environment.MachineName)
        Me.Sessao = theSessao
    End Sub

    ''' <summary>
    ''' Lock object for the pause list and the pause total. Field initializers run before any
    ''' constructor body, so it exists even though it is declared after the constructors.
    ''' </summary>
    Private syncObj As Object = New Object()

    ''' <summary>
    ''' Entry point of the saving thread. It saves Me, which is the same instance Thread.Start was
    ''' given. Any exception becomes a warning event, so a failed save cannot end the process
    ''' through an unhandled thread exception.
    ''' </summary>
    Protected Sub ExecutarSalvarAsync(Instancia As BOLogperformance)
        Try
            Me.Salva()
        Catch ex As Exception
            BOUtil.EventMsg(ex.Message, EventLogEntryType.Warning, BOUtil.eEventID.LogGravarExcecao)
        End Try
    End Sub

#End Region


End Class
