' Holds three business objects: a hospital status record and its per-equipment and per-specialty
' detail records. Each one mirrors its row as nullable fields and forwards all database work to a
' matching DB* class. Each object keeps a foreign code beside a cached reference object. The
' reference getters compare the two and reload the cache through the referenced object's Carrega
' whenever the codes differ, passing along the object's CurrentDB. Carrega methods clear those
' caches after loading so the next read follows the new codes. Saving goes through Salva, which
' checks required fields, or through BOInfoHospital.SalvaInfo, which enforces the rules tying
' Situacao, Validade and Restricao and then hands the header and both detail arrays to the DB
' layer together.
Imports TeldeRex

#Region "BOs"
''' <summary>
''' BOInfoHospital is the only class in this file marked Serializable; the equipment and specialty
''' classes below carry no such attribute.
''' </summary>
<Serializable()> _
Public Class BOInfoHospital

#Region "Variaveis internas da classe"
    ''' <summary>
    ''' Database selector for this object. It starts as Producao and is copied onto cached reference
    ''' objects whenever the getters create or reload them. The shared loaders do not read it and
    ''' take their own UseDB argument instead.
    ''' </summary>
    Protected friend _DefaultDB as eDatabases = eDatabases.Producao
    ''' <summary>
    ''' Foreign code that the Hospital getter compares against the cached object's own code. Setting
    ''' it leaves the cache alone, and the mismatch is caught on the next read.
    ''' </summary>
    Protected Friend _CodHospital As System.Nullable(Of Integer)
    ''' <summary>
    ''' Cache behind the Hospital getter. Carrega and ZeraObjeto set it to Nothing, which forces the
    ''' next read to build and load a fresh object.
    ''' </summary>
    Protected Friend _refCodHospital As BOHospital
    ''' <summary>
    ''' This record's own key. Salva does not require it, while Remove refuses to run without it.
    ''' </summary>
    Protected Friend _CodInfoHospital As System.Nullable(Of Integer)
    Protected Friend _CodResponsavel As System.Nullable(Of Integer)
    Protected Friend _refCodResponsavel As BOUsuario
    Protected Friend _DataHora As System.Nullable(Of Date)
    Protected Friend _Situacao As System.Nullable(Of Integer)
    ''' <summary>
    ''' Remove requires this value as well as the key and throws the same message when either is
    ''' missing.
    ''' </summary>
    Protected Friend _Tstamp As System.Nullable(Of Integer)
    Protected Friend _Validade As System.Nullable(Of Date)
    ''' <summary>
    ''' The Restricao setter limits this to 500 characters. SalvaInfo allows it, non-empty, only
    ''' together with Validade under ForaDeAcao.
    ''' </summary>
    Protected Friend _Restricao As String
#End Region

#Region "Properties da classe"
    ''' <summary>
    ''' Define em qual banco de dados o objeto deve conectar para realizar seus procedimentos dentro da classe
    ''' </summary>
    Public Property CurrentDB As eDatabases
        Get
            ' A new value reaches the cached Hospital or Usuario object only when a getter next
            ' creates or reloads it. A cache whose code still matches keeps its previous database
            ' setting.
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property
    Public Property CodHospital As System.Nullable(Of Integer)
        Get
            Return Me._CodHospital
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            Me._CodHospital = value
        End Set
    End Property
    ''' <summary>
    ''' Lazy getter with a reload test. Any of these marks a reload: a Nothing cache, a missing
    ''' CodHospital, a cached object without a code, or a code mismatch. Example: the cache was
    ''' loaded for hospital 7 and CodHospital is later set to 9, so the value comparison fails and
    ''' the same cached instance is reloaded with Carrega(9). With matching codes the cache is
    ''' returned untouched and no load runs.
    ''' </summary>
    Public ReadOnly Property Hospital As BOHospital
        Get
            Dim bCarrega As Boolean = False
            If Me._refCodHospital Is Nothing Then
                Me._refCodHospital = New BOHospital
                Me._refCodHospital.CurrentDB = Me._DefaultDB
                bCarrega = True
            End If
            ' Each test is guarded by Not bCarrega, and the HasValue checks come first. That order
            ' means the .Value comparison below runs only when both codes exist; moving it earlier
            ' would throw on an empty Nullable.
            If Not bCarrega And Not Me._CodHospital.HasValue Then
                bCarrega = True
            End If
            If Not bCarrega And Not Me._refCodHospital.CodHospital.HasValue Then
                bCarrega = True
            End If
            If Not bCarrega Then
                If Not Me._refCodHospital.CodHospital.Value = Me._CodHospital.Value Then
                    bCarrega = True
                End If
            End If
            If bCarrega Then
                ' Without a code the getter returns a new empty BOHospital rather than Nothing, so
                ' callers always get an object. A fresh one is built on every such read, replacing
                ' the one created above.
                If Not Me._CodHospital.HasValue Then
                    Me._refCodHospital = New BOHospital
                    Me._refCodHospital.CurrentDB = Me._DefaultDB
                Else
                    Me._refCodHospital.CurrentDB = Me._DefaultDB
                    ' The Boolean from Carrega is ignored, so a code with no matching row still
                    ' returns the cached instance in whatever state Carrega leaves it.
                    Me._refCodHospital.Carrega(Me._CodHospital.Value)
                End If
            End If
            Return Me._refCodHospital
        End Get
    End Property
    Public Property CodInfoHospital As System.Nullable(Of Integer)
        Get
            Return Me._CodInfoHospital
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            Me._CodInfoHospital = value
        End Set
    End Property
    Public Property CodResponsavel As System.Nullable(Of Integer)
        Get
            Return Me._CodResponsavel
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            Me._CodResponsavel = value
        End Set
    End Property
    ''' <summary>
    ''' Same reload test as Hospital, driven by CodResponsavel and the cached user's CodUsuario. In
    ''' the two detail classes below the equivalent getter is named Responsavel.
    ''' </summary>
    Public ReadOnly Property Usuario As BOUsuario
        Get
            Dim bCarrega As Boolean = False
            If Me._refCodResponsavel Is Nothing Then
                Me._refCodResponsavel = New BOUsuario
                Me._refCodResponsavel.CurrentDB = Me._DefaultDB
                bCarrega = True
            End If
            If Not bCarrega And Not Me._CodResponsavel.HasValue Then
                bCarrega = True
            End If
            If Not bCarrega And Not Me._refCodResponsavel.CodUsuario.HasValue Then
                bCarrega = True
            End If
            If Not bCarrega Then
                If Not Me._refCodResponsavel.CodUsuario.Value = Me._CodResponsavel.Value Then
                    bCarrega = True
                End If
            End If
            If bCarrega Then
                If Not Me._CodResponsavel.HasValue Then
                    Me._refCodResponsavel = New BOUsuario
                    Me._refCodResponsavel.CurrentDB = Me._DefaultDB
                Else
                    Me._refCodResponsavel.CurrentDB = Me._DefaultDB
                    Me._refCodResponsavel.Carrega(Me._CodResponsavel.Value)
                End If
            End If
            Return Me._refCodResponsavel
        End Get
    End Property
    Public Property DataHora As System.Nullable(Of Date)
        Get
            Return Me._DataHora
        End Get
        Set(ByVal value As System.Nullable(Of Date))
            Me._DataHora = value
        End Set
    End Property
    Public Property Situacao As System.Nullable(Of Integer)
        Get
            Return Me._Situacao
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            Me._Situacao = value
        End Set
    End Property
    Public Property Tstamp As System.Nullable(Of Integer)
        Get
            Return Me._Tstamp
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            Me._Tstamp = value
        End Set
    End Property
    Public Property Validade As System.Nullable(Of Date)
        Get
            Return Me._Validade
        End Get
        Set(ByVal value As System.Nullable(Of Date))
            Me._Validade = value
        End Set
    End Property
    Public Property Restricao As String
        Get
            Return Me._Restricao
        End Get
        Set(ByVal value As String)
            ' Nothing is accepted, as is any string up to 500 characters. A 501-character value
            ' throws before assignment, so the previous value stays. The message arguments are the
            ' field caption, the limit and the rejected text.
            If Not value Is Nothing AndAlso value.Length > 500 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmInfoHospitalRESTRICAO"), "500", value))
            End If
            Me._Restricao = value
        End Set
    End Property
#End Region

#Region "Procedimentos internos da Classe"
    ''' <summary>
    ''' Clears every data field and both caches but leaves _DefaultDB, so the database choice
    ''' survives a reset.
    ''' </summary>
    Protected Sub ZeraObjeto()
        Me._CodHospital = Nothing
        Me._refCodHospital = Nothing
        Me._CodInfoHospital = Nothing
        Me._CodResponsavel = Nothing
        Me._refCodResponsavel = Nothing
        Me._DataHora = Nothing
        Me._Situacao = Nothing
        Me._Tstamp = Nothing
        Me._Validade = Nothing
        Me._Restricao = Nothing
    End Sub
#End Region

#Region "Carregamento de objetos"
    ''' <summary>
    ''' The DB layer fills this object's fields from the record with the given key, inside Trans
    ''' when one is passed. Both caches are dropped afterwards, even when the load returns False, so
    ''' the next reference read reloads by the new codes instead of returning objects from the
    ''' previous record.
    ''' </summary>
    Public Function Carrega(ByVal CodInfoHospital As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim bRet As Boolean
        bRet = DBInfoHospital.Carrega(Me, CodInfoHospital, Trans)
        Me._refCodHospital = Nothing
        Me._refCodResponsavel = Nothing
        Return bRet
    End Function
    ''' <summary>
    ''' Shared loader that reads rows from UseDB, which defaults to Producao independently of any
    ''' instance's CurrentDB. Filtro, nMaxReg and Trans pass through unchanged.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroInfoHospital, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOInfoHospital()
        Return (DBInfoHospital.CarregaArray(Filtro, nMaxReg, Trans, UseDB))
    End Function
    ''' <summary>
    ''' Takes the same arguments as CarregaArray but returns the result as a DataTable instead of
    ''' business objects.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroInfoHospital, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Return (DBInfoHospital.CarregaDT(Filtro, nMaxReg, Trans, UseDB))
    End Function
#End Region

#Region "Persistencia dos objetos"
    ''' <summary>
    ''' Checks CodHospital, CodResponsavel, DataHora and Situacao in that order and throws for the
    ''' first one missing. Validade, Restricao, Tstamp and the key are optional here. Unlike
    ''' SalvaInfo, it neither defaults Situacao nor applies the ForaDeAcao rules.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Me._CodHospital Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmInfosHospitaisColCOD_HOSPITAL")))
        End If
        If Me._CodResponsavel Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmInfosHospitaisColCOD_RESPONSAVEL")))
        End If
        If Me._DataHora Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmInfosHospitaisColDATA_HORA")))
        End If
        If Me._Situacao Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmInfosHospitaisColSITUACAO")))
        End If
        DBInfoHospital.Salva(Me, Trans)
    End Sub
    ''' <summary>
    ''' Both the key and Tstamp must be set, so an object built in memory without them cannot be
    ''' removed. The same message is thrown for either gap.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Me._CodInfoHospital Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabINFO_HOSPITAISSingular").ToLower))
        End If
        If Me._Tstamp Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabINFO_HOSPITAISSingular").ToLower))
        End If
        DBInfoHospital.Remove(Me, Trans)
    End Sub
    ''' <summary>
    ''' Validates the situation rules and then passes this object and both detail arrays to
    ''' DBInfoHospital.SalvaInfo. It takes no Trans argument and does not call Salva, so Salva's
    ''' required-field checks are not run here.
    ''' </summary>
    Public Sub SalvaInfo(oaEqu As BOInfoHospitalEquipamento(), oaEsp As BOInfoHospitalEspecialidade())
        ' A missing Situacao becomes NaoAvaliado on this object before the checks. It stays so even if a
        ' check below throws.
        If Me.Situacao Is Nothing Then
            Me.Situacao = eSituacaoHospitais.NaoAvaliado
        End If
        ' ForaDeAcao is the only value that may carry Validade or Restricao. Any other value with
        ' either one set is rejected. An empty Restricao counts as absent, the same as Nothing.
        If ((Me.Situacao.Value <> eSituacaoHospitais.ForaDeAcao) And (Not Me.Validade Is Nothing Or Not String.IsNullOrEmpty(Me.Restricao))) Then
            ' The message inserts the display text that BOSituacaoHospitais.Valor2Texto returns
            ' for ForaDeAcao.
            Throw New ApplicationException(String.Format("Data de validade e restrição só pode ser informados quando o hospital for avaliado como {0}", EVTADOR.BOSituacaoHospitais.Valor2Texto(EVTADOR.eSituacaoHospitais.ForaDeAcao)))
        End If
        ' With ForaDeAcao both are required, so Validade alone or Restricao alone fails here.
        If ((Me.Situacao.Value = eSituacaoHospitais.ForaDeAcao) And (Me.Validade Is Nothing Or String.IsNullOrEmpty(Me.Restricao))) Then
            Throw New ApplicationException(String.Format("Data de validade e restrição são obrigatórios quando o hospital for avaliado como {0}", EVTADOR.BOSituacaoHospitais.Valor2Texto(EVTADOR.eSituacaoHospitais.ForaDeAcao)))
        End If
        If Not Me.Validade Is Nothing Then
            ' Two minutes of slack let a validity entered as "now" pass after a short delay. At
            ' 10:00:00 a Validade of 09:58:30 is accepted and 09:57:59 is rejected. Only a set
            ' Validade is checked, and under the rules above that means ForaDeAcao.
            If Me.Validade.Value < BOMisc.DataHoraAtual().AddMinutes(-2) Then
                Throw New ApplicationException("Data de validade não pode ser anterior ao horário corrente.")
            End If
        End If
        ' Reached only when every rule above has passed. At this point Situacao has a value, and
        ' Validade and Restricao are either both set under ForaDeAcao or both absent otherwise.
        DBInfoHospital.SalvaInfo(Me, oaEqu, oaEsp)
    End Sub
    ''' <summary>
    ''' Saves only detail records, with no header, inside one transaction opened on Producao
    ''' whatever the items' CurrentDB values are. Either every item is saved and committed, or the
    ''' transaction is rolled back and the exception rethrown.
    ''' </summary>
    Public Shared Sub SalvaApenasDetalhes(oaEqu As BOInfoHospitalEquipamento(), oaEsp As BOInfoHospitalEspecialidade())
        ' Declared before Try so the Catch block can see it. It stays Nothing if CriaTransacao
        ' itself fails, and then no rollback is attempted.
        Dim Trans As Object = Nothing
        Try
            Trans = DBControl.CriaTransacao(eDatabases.Producao)
            ' A Nothing array is skipped, and an empty one simply saves nothing.
            If Not oaEqu Is Nothing Then
                For Each oEqu As BOInfoHospitalEquipamento In oaEqu
                    ' Each item's key is cleared before its Salva, which changes the caller's
                    ' objects in place. After a rollback those keys stay cleared.
                    oEqu.CodInfoHospEq = Nothing
                    ' Each Salva runs that item's required-field checks. The first item that fails
                    ' throws, and the rows already written in Trans are rolled back with the rest.
                    oEqu.Salva(Trans)
                Next
            End If
            If Not oaEsp Is Nothing Then
                For Each oEsp As BOInfoHospitalEspecialidade In oaEsp
                    oEsp.CodInfoHospEspec = Nothing
                    oEsp.Salva(Trans)
                Next
            End If
            ' The commit runs only after both loops finish.
            DBControl.FinalizaTransacao(Trans, True)
        Catch ex As Exception
            ' Errors from the rollback are swallowed so they cannot hide the exception that caused
            ' it.
            Try
                If Not Trans Is Nothing Then
                    DBControl.FinalizaTransacao(Trans, False)
                End If
            Catch
            End Try
            ' A bare Throw rethrows the original exception with its stack trace intact.
            Throw
        End Try
    End Sub
#End Region

End Class
''' <summary>
''' Detail record for one hospital equipment entry. It follows the same cache-and-reload pattern,
''' required-field checks and DB forwarding as BOInfoHospital, and adds lookups by equipment code.
''' </summary>
Public Class BOInfoHospitalEquipamento

#Region "Variaveis internas da classe"
    Protected friend _DefaultDB as eDatabases = eDatabases.Producao
    ''' <summary>
    ''' Foreign code that the EquipamentoHospital getter compares against its cached object; Salva
    ''' requires it.
    ''' </summary>
    Protected Friend _CodEqHosp As System.Nullable(Of Integer)
    Protected Friend _refCodEqHosp As BOEquipamentoHospital
    ''' <summary>
    ''' This record's own key. SalvaApenasDetalhes clears it before saving, and Remove requires it.
    ''' </summary>
    Protected Friend _CodInfoHospEq As System.Nullable(Of Integer)
    Protected Friend _CodResponsavel As System.Nullable(Of Integer)
    Protected Friend _refCodResponsavel As BOUsuario
    Protected Friend _DataHora As System.Nullable(Of Date)
    Protected Friend _Situacao As System.Nullable(Of Integer)
    Protected Friend _Tstamp As System.Nullable(Of Integer)
#End Region

#Region "Properties da classe"
    ''' <summary>
    ''' Define em qual banco de dados o objeto deve conectar para realizar seus procedimentos dentro da classe
    ''' </summary>
    Public Property CurrentDB As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property
    Public Property CodEqHosp As System.Nullable(Of Integer)
        Get
            Return Me._CodEqHosp
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            Me._CodEqHosp = value
        End Set
    End Property
    ''' <summary>
    ''' Same reload test as BOInfoHospital.Hospital. The cache is reloaded through Carrega when it
    ''' is missing, when either code is empty, or when the codes differ. A fresh empty object is
    ''' returned when CodEqHosp has no value.
    ''' </summary>
    Public ReadOnly Property EquipamentoHospital As BOEquipamentoHospital
        Get
            Dim bCarrega As Boolean = False
            If Me._refCodEqHosp Is Nothing Then
                Me._refCodEqHosp = New BOEquipamentoHospital
                Me._refCodEqHosp.CurrentDB = Me._DefaultDB
                bCarrega = True
            End If
            If Not bCarrega And Not Me._CodEqHosp.HasValue Then
                bCarrega = True
            End If
            If Not bCarrega And Not Me._refCodEqHosp.CodEqHosp.HasValue Then
                bCarrega = True
            End If
            If Not bCarrega Then
                If Not Me._refCodEqHosp.CodEqHosp.Value = Me._CodEqHosp.Value Then
                    bCarrega = True
                End If
            End If
            If bCarrega Then
                If Not Me._CodEqHosp.HasValue Then
                    Me._refCodEqHosp = New BOEquipamentoHospital
                    Me._refCodEqHosp.CurrentDB = Me._DefaultDB
                Else
                    Me._refCodEqHosp.CurrentDB = Me._DefaultDB
                    Me._refCodEqHosp.Carrega(Me._CodEqHosp.Value)
                End If
            End If
            Return Me._refCodEqHosp
        End Get
    End Property
    Public Property CodInfoHospEq As System.Nullable(Of Integer)
        Get
            Return Me._CodInfoHospEq
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            Me._CodInfoHospEq = value
        End Set
    End Property
    Public Property CodResponsavel As System.Nullable(Of Integer)
        Get
            Return Me._CodResponsavel
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            Me._CodResponsavel = value
        End Set
    End Property
    ''' <summary>
    ''' Reload test keyed on CodResponsavel against the cached user's CodUsuario; it behaves the
    ''' same as BOInfoHospital.Usuario.
    ''' </summary>
    Public ReadOnly Property Responsavel As BOUsuario
        Get
            Dim bCarrega As Boolean = False
            If Me._refCodResponsavel Is Nothing Then
                Me._refCodResponsavel = New BOUsuario
                Me._refCodResponsavel.CurrentDB = Me._DefaultDB
                bCarrega = True
            End If
            If Not bCarrega And Not Me._CodResponsavel.HasValue Then
                bCarrega = True
            End If
            If Not bCarrega And Not Me._refCodResponsavel.CodUsuario.HasValue Then
                bCarrega = True
            End If
            If Not bCarrega Then
                If Not Me._refCodResponsavel.CodUsuario.Value = Me._CodResponsavel.Value Then
                    bCarrega = True
                End If
            End If
            If bCarrega Then
                If Not Me._CodResponsavel.HasValue Then
                    Me._refCodResponsavel = New BOUsuario
                    Me._refCodResponsavel.CurrentDB = Me._DefaultDB
                Else
                    Me._refCodResponsavel.CurrentDB = Me._DefaultDB
                    Me._refCodResponsavel.Carrega(Me._CodResponsavel.Value)
                End If
            End If
            Return Me._refCodResponsavel
        End Get
    End Property
    ''' <summary>
    ''' Named Datahora here but DataHora in BOInfoHospital. VB resolves names without regard to
    ''' case, so either spelling compiles against this property.
    ''' </summary>
    Public Property Datahora As System.Nullable(Of Date)
        Get
            Return Me._DataHora
        End Get
        Set(ByVal value As System.Nullable(Of Date))
            Me._DataHora = value
        End Set
    End Property
    Public Property Situacao As System.Nullable(Of Integer)
        Get
            Return Me._Situacao
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            Me._Situacao = value
        End Set
    End Property
    Public Property Tstamp As System.Nullable(Of Integer)
        Get
            Return Me._Tstamp
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            Me._Tstamp = value
        End Set
    End Property
#End Region

#Region "Procedimentos internos da Classe"
    ''' <summary>
    ''' Resets all data fields and both caches but keeps _DefaultDB.
    ''' </summary>
    Protected Sub ZeraObjeto()
        Me._CodEqHosp = Nothing
        Me._refCodEqHosp = Nothing
        Me._CodInfoHospEq = Nothing
        Me._CodResponsavel = Nothing
        Me._refCodResponsavel = Nothing
        Me._DataHora = Nothing
        Me._Situacao = Nothing
        Me._Tstamp = Nothing
    End Sub
#End Region

#Region "Carregamento de objetos"
    ''' <summary>
    ''' Loads by this record's own key, then drops both caches so reference reads follow the loaded
    ''' codes. The DB layer's result is returned even when it is False.
    ''' </summary>
    Public Function Carrega(ByVal CodInfoHospEq As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim bRet As Boolean
        bRet = DBInfoHospitalEquipamento.Carrega(Me, CodInfoHospEq, Trans)
        Me._refCodEqHosp = Nothing
        Me._refCodResponsavel = Nothing
        Return bRet
    End Function
    ''' <summary>
    ''' Loads into this object the record the DB layer selects for the given equipment code, then
    ''' drops both caches the same way Carrega does.
    ''' </summary>
    Public Function CarregaUltimo(ByVal CodEqHosp As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim bRet As Boolean
        bRet = DBInfoHospitalEquipamento.CarregaUltimo(Me, CodEqHosp, Trans)
        Me._refCodEqHosp = Nothing
        Me._refCodResponsavel = Nothing
        Return bRet
    End Function
    ''' <summary>
    ''' Loads by the equipment code and Datahora pair. Unlike Carrega and CarregaUltimo, it leaves
    ''' both caches in place. A cached reference is reused when its code matches the loaded one and
    ''' is reloaded on the next read when it differs.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodEqHosp As System.Nullable(Of Integer), ByVal Datahora As System.Nullable(Of Date), Optional ByVal Trans As Object = Nothing) As Boolean
        Return (DBInfoHospitalEquipamento.CarregaAK1(Me, CodEqHosp, Datahora, Trans))
    End Function
    ''' <summary>
    ''' Convenience form of CarregaListaAK1Excecao with no exception list. oList is typed Object, so
    ''' the list type is whatever the DB layer accepts.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroInfoHospitalEquipamento, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBInfoHospitalEquipamento.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub
    ''' <summary>
    ''' Forwards every argument unchanged to the DB layer, including oExceptionList, which is also
    ''' typed Object.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroInfoHospitalEquipamento, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBInfoHospitalEquipamento.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub
    ''' <summary>
    ''' Reads rows from UseDB, which defaults to Producao regardless of any instance's CurrentDB.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroInfoHospitalEquipamento, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOInfoHospitalEquipamento()
        Return (DBInfoHospitalEquipamento.CarregaArray(Filtro, nMaxReg, Trans, UseDB))
    End Function
#End Region

#Region "Persistencia dos objetos"
    ''' <summary>
    ''' Throws for the first missing value among CodEqHosp, CodResponsavel, DataHora and Situacao,
    ''' in that order. The key and Tstamp may be empty, which is the state SalvaApenasDetalhes
    ''' leaves the key in.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Me._CodEqHosp Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmInfosHospitaisEquipamentosColCOD_EQ_HOSP")))
        End If
        If Me._CodResponsavel Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmInfosHospitaisEquipamentosColCOD_RESPONSAVEL")))
        End If
        If Me._DataHora Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmInfosHospitaisEquipamentosColDATA_HORA")))
        End If
        If Me._Situacao Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmInfosHospitaisEquipamentosColSITUACAO")))
        End If
        DBInfoHospitalEquipamento.Salva(Me, Trans)
    End Sub
    ''' <summary>
    ''' Needs both the key and Tstamp and throws the same message for either.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Me._CodInfoHospEq Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabINFO_HOSPITAIS_EQUIPAMENTOSSingular").ToLower))
        End If
        If Me._Tstamp Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabINFO_HOSPITAIS_EQUIPAMENTOSSingular").ToLower))
        End If
        DBInfoHospitalEquipamento.Remove(Me, Trans)
    End Sub
#End Region

End Class
''' <summary>
''' Detail record for one hospital specialty. It follows the same pattern as the equipment class and
''' adds bed and emergency counts.
''' </summary>
Public Class BOInfoHospitalEspecialidade

#Region "Variaveis internas da classe"
    Protected friend _DefaultDB as eDatabases = eDatabases.Producao
    Protected Friend _CodHospEspecialidade As System.Nullable(Of Integer)
    Protected Friend _refCodHospEspecialidade As BOHospitalEspecialidade
    Protected Friend _CodInfoHospEspec As System.Nullable(Of Integer)
    Protected Friend _CodResponsavel As System.Nullable(Of Integer)
    Protected Friend _refCodResponsavel As BOUsuario
    Protected Friend _DataHora As System.Nullable(Of Date)
    ''' <summary>
    ''' Leitos and VagaEmergencia have no range check at this layer and Salva does not require them,
    ''' so Nothing, zero or negative values pass through to the DB layer.
    ''' </summary>
    Protected Friend _Leitos As System.Nullable(Of Integer)
    Protected Friend _Situacao As System.Nullable(Of Integer)
    Protected Friend _Tstamp As System.Nullable(Of Integer)
    Protected Friend _VagaEmergencia As System.Nullable(Of Integer)
#End Region

#Region "Properties da classe"
    ''' <summary>
    ''' Define em qual banco de dados o objeto deve conectar para realizar seus procedimentos dentro da classe
    ''' </summary>
    Public Property CurrentDB As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property
    Public Property CodHospEspecialidade As System.Nullable(Of Integer)
        Get
            Return Me._CodHospEspecialidade
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            Me._CodHospEspecialidade = value
        End Set
    End Property
    ''' <summary>
    ''' Reload test keyed on CodHospEspecialidade against the cached object's code. A mismatch
    ''' reloads the same instance through Carrega, and a missing code yields a fresh empty object.
    ''' </summary>
    Public ReadOnly Property HospitalEspecialidade As BOHospitalEspecialidade
        Get
            Dim bCarrega As Boolean = False
            If Me._refCodHospEspecialidade Is Nothing Then
                Me._refCodHospEspecialidade = New BOHospitalEspecialidade
                Me._refCodHospEspecialidade.CurrentDB = Me._DefaultDB
                bCarrega = True
            End If
            If Not bCarrega And Not Me._CodHospEspecialidade.HasValue Then
                bCarrega = True
            End If
            If Not bCarrega And Not Me._refCodHospEspecialidade.CodHospEspecialidade.HasValue Then
                bCarrega = True
            End If
            If Not bCarrega Then
                If Not Me._refCodHospEspecialidade.CodHospEspecialidade.Value = Me._CodHospEspecialidade.Value Then
                    bCarrega = True
                End If
            End If
            If bCarrega Then
                If Not Me._CodHospEspecialidade.HasValue Then
                    Me._refCodHospEspecialidade = New BOHospitalEspecialidade
                    Me._refCodHospEspecialidade.CurrentDB = Me._DefaultDB
                Else
                    Me._refCodHospEspecialidade.CurrentDB = Me._DefaultDB
                    Me._refCodHospEspecialidade.Carrega(Me._CodHospEspecialidade.Value)
                End If
            End If
            Return Me._refCodHospEspecialidade
        End Get
    End Property
    Public Property CodInfoHospEspec As System.Nullable(Of Integer)
        Get
            Return Me._CodInfoHospEspec
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            Me._CodInfoHospEspec = value
        End Set
    End Property
    Public Property CodResponsavel As System.Nullable(Of Integer)
        Get
            Return Me._CodResponsavel
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            Me._CodResponsavel = value
        End Set
    End Property
    ''' <summary>
    ''' Same reload test as the equipment Responsavel getter, keyed on CodResponsavel.
    ''' </summary>
    Public ReadOnly Property Responsavel As BOUsuario
        Get
            Dim bCarrega As Boolean = False
            If Me._refCodResponsavel Is Nothing Then
                Me._refCodResponsavel = New BOUsuario
                Me._refCodResponsavel.CurrentDB = Me._DefaultDB
                bCarrega = True
            End If
            If Not bCarrega And Not Me._CodResponsavel.HasValue Then
                bCarrega = True
            End If
            If Not bCarrega And Not Me._refCodResponsavel.CodUsuario.HasValue Then
                bCarrega = True
            End If
            If Not bCarrega Then
                If Not Me._refCodResponsavel.CodUsuario.Value = Me._CodResponsavel.Value Then
                    bCarrega = True
                End If
            End If
            If bCarrega Then
                If Not Me._CodResponsavel.HasValue Then
                    Me._refCodResponsavel = New BOUsuario
                    Me._refCodResponsavel.CurrentDB = Me._DefaultDB
                Else
                    Me._refCodResponsavel.CurrentDB = Me._DefaultDB
                    Me._refCodResponsavel.Carrega(Me._CodResponsavel.Value)
                End If
            End If
            Return Me._refCodResponsavel
        End Get
    End Property
    Public Property Datahora As System.Nullable(Of Date)
        Get
            Return Me._DataHora
        End Get
        Set(ByVal value As System.Nullable(Of Date))
            Me._DataHora = value
        End Set
    End Property
    Public Property Leitos As System.Nullable(Of Integer)
        Get
            Return Me._Leitos
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            Me._Leitos = value
        End Set
    End Property
    Public Property Situacao As System.Nullable(Of Integer)
        Get
            Return Me._Situacao
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            Me._Situacao = value
        End Set
    End Property
    Public Property Tstamp As System.Nullable(Of Integer)
        Get
            Return Me._Tstamp
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            Me._Tstamp = value
        End Set
    End Property
    Public Property VagaEmergencia As System.Nullable(Of Integer)
        Get
            Return Me._VagaEmergencia
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            Me._VagaEmergencia = value
        End Set
    End Property
#End Region

#Region "Procedimentos internos da Classe"
    ''' <summary>
    ''' Clears every data field, including Leitos and VagaEmergencia, and both caches; _DefaultDB is
    ''' kept.
    ''' </summary>
    Protected Sub ZeraObjeto()
        Me._CodHospEspecialidade = Nothing
        Me._refCodHospEspecialidade = Nothing
        Me._CodInfoHospEspec = Nothing
        Me._CodResponsavel = Nothing
        Me._refCodResponsavel = Nothing
        Me._DataHora = Nothing
        Me._Leitos = Nothing
        Me._Situacao = Nothing
        Me._Tstamp = Nothing
        Me._VagaEmergencia = Nothing
    End Sub
#End Region

#Region "Carregamento de objetos"
    ''' <summary>
    ''' Loads by this record's key, drops both caches afterwards and returns the DB layer's result
    ''' unchanged.
    ''' </summary>
    Public Function Carrega(ByVal CodInfoHospEspec As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim bRet As Boolean
        bRet = DBInfoHospitalEspecialidade.Carrega(Me, CodInfoHospEspec, Trans)
        Me._refCodHospEspecialidade = Nothing
        Me._refCodResponsavel = Nothing
        Return bRet
    End Function
    ''' <summary>
    ''' Loads the record the DB layer selects for the given specialty code, then drops both caches.
    ''' </summary>
    Public Function CarregaUltimo(ByVal CodHospEspecialidade As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim bRet As Boolean
        bRet = DBInfoHospitalEspecialidade.CarregaUltimo(Me, CodHospEspecialidade, Trans)
        Me._refCodHospEspecialidade = Nothing
        Me._refCodResponsavel = Nothing
        Return bRet
    End Function
    ''' <summary>
    ''' Loads by specialty code and Datahora without touching the caches. The getters still reload a
    ''' cache whose code no longer matches.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodHospEspecialidade As System.Nullable(Of Integer), ByVal Datahora As System.Nullable(Of Date), Optional ByVal Trans As Object = Nothing) As Boolean
        Return (DBInfoHospitalEspecialidade.CarregaAK1(Me, CodHospEspecialidade, Datahora, Trans))
    End Function
    ''' <summary>
    ''' Same as CarregaListaAK1Excecao with Nothing for the exception list.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroInfoHospitalEspecialidade, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBInfoHospitalEspecialidade.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroInfoHospitalEspecialidade, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBInfoHospitalEspecialidade.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub
    ''' <summary>
    ''' Reads rows from UseDB, Producao by default, independent of any instance.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroInfoHospitalEspecialidade, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOInfoHospitalEspecialidade()
        Return (DBInfoHospitalEspecialidade.CarregaArray(Filtro, nMaxReg, Trans, UseDB))
    End Function
#End Region

#Region "Persistencia dos objetos"
    ''' <summary>
    ''' Checks CodHospEspecialidade, CodResponsavel, DataHora and Situacao in that order; Leitos and
    ''' VagaEmergencia are optional.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Me._CodHospEspecialidade Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmInfosHospitaisEspecialidadesColCOD_HOSP_ESPECIALIDADE")))
        End If
        If Me._CodResponsavel Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmInfosHospitaisEspecialidadesColCOD_RESPONSAVEL")))
        End If
        If Me._DataHora Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmInfosHospitaisEspecialidadesColDATA_HORA")))
        End If
        If Me._Situacao Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmInfosHospitaisEspecialidadesColSITUACAO")))
        End If
        DBInfoHospitalEspecialidade.Salva(Me, Trans)
    End Sub
    ''' <summary>
    ''' Refuses to run without both the key and Tstamp and throws one message for either case.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Me._CodInfoHospEspec Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabINFO_HOSPITAIS_ESPECIALIDADESingular").ToLower))
        End If
        If Me._Tstamp Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabINFO_HOSPITAIS_ESPECIALIDADESingular").ToLower))
        End If
        DBInfoHospitalEspecialidade.Remove(Me, Trans)
    End Sub
#End Region

End Class
#End Region
