''' <summary>
''' Class BOEquipamentoHospital.
''' </summary>
Public Class BOEquipamentoHospital
#Region "Dim's"
    ''' <summary>
    ''' Banco de dados onde buscará as informações
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
#End Region

#Region "Construtores"
#End Region

#Region "Campos"

    ''' <summary>
    ''' Banco de dados utilizado pelo BO
    ''' </summary>
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property

    Protected Friend _CodEqHosp As Integer?
    ''' <summary>
    ''' Codigo do Equipamento no Hospital
    ''' </summary>
    Public Property CodEqHosp() As Integer?
        Get
            Return _CodEqHosp
        End Get
        Set(ByVal Value As Integer?)
            _CodEqHosp = Value
        End Set
    End Property

    Protected Friend _CodHospital As Integer?
    ''' <summary>
    ''' Codigo do Hospital
    ''' </summary>
    Public Property CodHospital() As Integer?
        Get
            Return _CodHospital
        End Get
        Set(ByVal Value As Integer?)
            _CodHospital = Value
        End Set
    End Property

    Protected Friend _refCodHospital As BOHospital
    ''' <summary>
    ''' Lazily built and cached. It is reloaded when there is no cached object, when CodHospital is
    ''' empty, when the cached hospital has no code, or when its code differs from CodHospital, so
    ''' changing CodHospital is picked up on the next read.
    ''' </summary>
    Public ReadOnly Property Hospital() As BOHospital
        Get
            Dim bLocalReload As Boolean = False
            If (_refCodHospital Is Nothing) Then
                _refCodHospital = New BOHospital
                ' The hospital always reads from the same database as this object.
                _refCodHospital.CurrentDB = _DefaultDB
                bLocalReload = True
            End If

            If (Not bLocalReload) And (Not _CodHospital.HasValue) Then
                bLocalReload = True
            End If
            If (Not bLocalReload) And (Not _refCodHospital.CodHospital.HasValue) Then
                bLocalReload = True
            End If
            If (Not bLocalReload) Then
                ' Both values are known to be set here, because the two checks above force a
                ' reload when either is missing.
                If (_refCodHospital.CodHospital.Value <> _CodHospital.Value) Then
                    bLocalReload = True
                End If
            End If
            If bLocalReload Then

                ' With no hospital code there is nothing to load, so a blank hospital is returned
                ' instead of calling Carrega.
                If (Not _CodHospital.HasValue) Then
                    Me._refCodHospital = New BOHospital
                    Me._refCodHospital.CurrentDB = _DefaultDB
                Else
                    Me._refCodHospital.CurrentDB = _DefaultDB
                    Me._refCodHospital.Carrega(_CodHospital.Value, Nothing)
                End If
            End If

            Return _refCodHospital
        End Get
    End Property

    Protected Friend _Nome As String
    ''' <summary>
    ''' Nome do Equipamento
    ''' </summary>
    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal Value As String)
            ' Names longer than 50 characters are rejected before the field is changed, so the old
            ' value is kept.
            If (Value.Length > 50) Then
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmEquipamentosHospitaisColNOME"), "50", Value))
            End If
            _Nome = Value
        End Set
    End Property

    Protected Friend _Tstamp As Integer?
    Public Property Tstamp() As Integer?
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Integer?)
            _Tstamp = Value
        End Set
    End Property

    Protected Sub ZeraObjeto()
        _CodEqHosp = Nothing
        _CodHospital = Nothing
        _refCodHospital = Nothing
        ' The name resets to empty, which Salva treats as not filled in.
        _Nome = String.Empty
        _Tstamp = Nothing
    End Sub

#End Region

#Region "Metodos de Carga"
    ''' <summary>
    ''' Carrega os dados do BO pelo Codigo do Equipamento no Hospital 
    ''' </summary>
    ''' <param name="CodEqHosp">Codigo do Equipamento no Hospital</param>
    ''' <returns>Retorna o informação do BO solicitado</returns>
    Public Function Carrega(ByVal CodEqHosp As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim bReturn As Boolean = DBEquipamentoHospital.Carrega(Me, CodEqHosp, Trans)
        ' The cached hospital is dropped because the load may have changed CodHospital. The next
        ' read of Hospital then fetches the matching record.
        _refCodHospital = Nothing
        Return bReturn
    End Function

    ''' <summary>
    ''' Carrega os dados do BO pelo Nome Usado na Atendimento
    ''' </summary>
    ''' <param name="CodHospital">Codigo do Hospital</param>
    ''' <param name="FiltroNome">Nome do Equipamento</param>
    ''' <returns>Retorna o informação do(s) BO(s) solicitado(s)</returns>
    Public Function CarregaAK1(ByVal CodHospital As Integer?, ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return CBool(DBEquipamentoHospital.CarregaAK1(Me, CodHospital, FiltroNome, Trans))
    End Function


    ''' <summary>
    ''' Carrega uma Lista de BOs [BOEquipamentoHospital] de acordo com o Filtro enviado
    ''' </summary>
    ''' <param name="oList">[out][type(System.Collections.Generic.List(Of BOEquipamentoHospital))] Lista que conterá os BOs carregados</param>
    ''' <param name="Filtro">Filtros a serem aplicados para a busca dos BOs</param>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroEquipamentoHospital, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        ' This is the exception-list variant with no exclusions.
        DBEquipamentoHospital.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' Carrega uma Lista de BOs [BOEquipamentoHospital] de acordo com o Filtro enviado
    ''' </summary>
    ''' <param name="oList">[out][type(System.Collections.Generic.List(Of BOEquipamentoHospital))] Lista que conterá os BOs carregados</param>
    ''' <param name="Filtro">Filtros a serem aplicados para a busca dos BOs</param>
    ''' <param name="oExceptionList">Lista de Objetos que não devem ser lidos</param>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroEquipamentoHospital, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBEquipamentoHospital.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' Carrega uma lista de BO's de acordo com o filtro enviado por parâmetro
    ''' </summary>
    ''' <param name="Filtro">Filtro que será utilizado para montagem da lista (Esperado FiltroEquipamentoHospital)</param>
    ''' <param name="nMaxReg">Número máximo de objetos que serão retornados pela pesquisa</param>
    ''' <returns>Um array de BO's de acordo com o FiltroEquipamentoHospital</returns>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroEquipamentoHospital, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOEquipamentoHospital()
        ' Being Shared, this does not follow any instance's CurrentDB. It reads from UseDB, which
        ' defaults to Producao.
        Return DBEquipamentoHospital.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function

#End Region

#Region "Metodos de Alteração"

    ''' <summary>
    ''' Salva o BO [BOEquipamentoHospital] na base de dados
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' Both required fields are checked before the database call, so an incomplete object never
        ' reaches DBEquipamentoHospital.Salva.
        If (Not _CodHospital.HasValue) Then
           Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmEquipamentosHospitaisColCOD_HOSPITAL")))
        End If
        ' In Visual Basic, Nothing compares equal to String.Empty with =, so this rejects both an
        ' empty name and a name never set.
        If (_Nome = String.Empty) Then
           Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmEquipamentosHospitaisColNOME")))
        End If
        DBEquipamentoHospital.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' Remove o BO da base de dados
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)

        ' A record counts as saved only when it has both a code and a version stamp. If either is
        ' missing, the same not-yet-saved message is raised.
        If Not _CodEqHosp.HasValue Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), TeldeRex.ML.Valor("TabEQUIPAMENTOS_HOSPITAISSingular").ToLower))
        End If
        If Not _Tstamp.HasValue Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), TeldeRex.ML.Valor("TabEQUIPAMENTOS_HOSPITAISSingular").ToLower))
        End If

        DBEquipamentoHospital.Remove(Me, Trans)
    End Sub

#End Region

End Class
