''' <summary>
''' Holds a record that links CodPaciente to a CodJCP, a checking user and a date, and sends every
''' load, save and delete to DBFechamentoConsumo. The JustificativaChecagemPrescricao property keeps
''' a cached BOJustificativaChecagemPrescricao and reloads it whenever CodJCP stops matching it, and
''' both Carrega methods drop that cache first. RegistraFechamentoChamado saves one record and a
''' list of BOMaterialConsumo through one BOOpcoes on the MAT database. It commits after the last
''' save, or requests a rollback and rethrows on the first exception.
''' </summary>
Public Class BOFechamentoConsumo
    Protected Friend _Clone As BOMaterialInsumo
    Protected Friend _CodFechamentoConsumo As Nullable(Of Integer)
    Protected Friend _CodJCP As Nullable(Of Integer)
    Protected Friend _refCodJCP As BOJustificativaChecagemPrescricao
    Protected Friend _CodUsuarioChecagem As Nullable(Of Integer)
    Protected Friend _CodPaciente As Nullable(Of Integer)
    Protected Friend _DataChecagem As Nullable(Of DateTime)
    Protected Friend _Tstamp As Nullable(Of Integer)

#Region "Properties"

    Public Property CodFechamentoConsumo() As Nullable(Of Integer)
        Get
            Return _CodFechamentoConsumo
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodFechamentoConsumo = Value
        End Set
    End Property

    Public Property CodJCP() As Nullable(Of Integer)
        Get
            Return _CodJCP
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodJCP = Value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the cache in four cases: no cached object, no CodJCP, a cached object without
    ''' CodJcp, or codes that differ. For example, CodJCP 5 over a cached CodJcp 3 calls Carrega(5)
    ''' on the cached instance, while 5 over 5 returns it with no load. With CodJCP Nothing, each
    ''' read returns a new empty object.
    ''' </summary>
    Public ReadOnly Property JustificativaChecagemPrescricao() As BOJustificativaChecagemPrescricao
        Get
            Dim bReload As Boolean = False
            If (_refCodJCP Is Nothing) Then
                _refCodJCP = New BOJustificativaChecagemPrescricao
                bReload = True
            End If
            If Not (bReload) And Not (_CodJCP.HasValue) Then bReload = True
            If Not (bReload) And Not (_refCodJCP.CodJcp.HasValue) Then bReload = True
            If Not (bReload) Then If (_refCodJCP.CodJcp.Value <> _CodJCP.Value) Then bReload = True

            If (bReload) Then
                If Not (_CodJCP.HasValue) Then
                    _refCodJCP = New BOJustificativaChecagemPrescricao
                Else
                    ' Passes Nothing for Opcoes, whatever options were used to load this record.
                    _refCodJCP.Carrega(_CodJCP.Value, Nothing)
                End If
            End If
            Return _refCodJCP
        End Get
    End Property


    Public Property CodUsuarioChecagem() As Nullable(Of Integer)
        Get
            Return _CodUsuarioChecagem
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodUsuarioChecagem = Value
        End Set
    End Property

    Public Property CodPaciente() As Nullable(Of Integer)
        Get
            Return _CodPaciente
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodPaciente = Value
        End Set
    End Property

    Public Property DataChecagem() As Nullable(Of DateTime)
        Get
            Return _DataChecagem
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            _DataChecagem = Value
        End Set
    End Property

    Public Property Tstamp() As Nullable(Of Integer)
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _Tstamp = Value
        End Set
    End Property

#End Region

    Public Function Carrega(ByVal CodMi As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        ' Dropping the cache forces the next read to reload it, even when the new CodJCP equals
        ' the old one.
        _refCodJCP = Nothing
        Return DBFechamentoConsumo.Carrega(Me, CodMi, Opcoes)
    End Function

    Public Function CarregaAK1(ByVal CodPaciente As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        _refCodJCP = Nothing
        ' Same cache reset as Carrega, but CodPaciente is the lookup value passed on.
        Return DBFechamentoConsumo.CarregaAK1(Me, CodPaciente, Opcoes)
    End Function


    Public Shared Function CarregaArray(ByVal Filtro As FiltroFechamentoConsumo, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOFechamentoConsumo()
        Return DBFechamentoConsumo.CarregaArray(Filtro, Opcoes, MaxReg)
    End Function

    ''' <summary>
    ''' This overload takes a list of integers instead of a filter and hands it to the data layer
    ''' unchanged.
    ''' </summary>
    Public Shared Function CarregaArray(lCodPrescricoes As List(Of Integer), Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As BOFechamentoConsumo()
        Return DBFechamentoConsumo.CarregaArray(lCodPrescricoes, Opcoes, MaxReg)
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroFechamentoConsumo, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
        Return DBFechamentoConsumo.CarregaDT(Filtro, Opcoes, MaxReg)
    End Function

    Public Sub Salva(Optional ByVal Opcoes As BOOpcoes = Nothing)
        ' CodPaciente is checked first, so a record missing both fields reports only the Paciente
        ' message.
        If Not _CodPaciente.HasValue Then _
           Throw New ApplicationException("Paciente: Campo obrigatório não preenchido.")
        If Not _CodJCP.HasValue Then _
          Throw New ApplicationException("Justificativa: Campo obrigatório não preenchido.")

        DBFechamentoConsumo.Salva(Me, Opcoes)
    End Sub

    Public Sub Remove(Optional ByVal Opcoes As BOOpcoes = Nothing)
        ' Removal checks CodFechamentoConsumo, not the fields that Salva requires.
        If Not _CodFechamentoConsumo.HasValue Then _
           Throw New ApplicationException("Este Fechamento Consumo ainda não foi salvo no banco de dados para poder ser removido.")

        DBFechamentoConsumo.Remove(Me, Opcoes)
    End Sub


    ''' <summary>
    ''' The record is saved before the items, and every Salva receives the same oOpc, so all the
    ''' writes go through the transaction started here.
    ''' </summary>
    Public Shared Sub RegistraFechamentoChamado(_fechamento As BOFechamentoConsumo, listaConsumo As List(Of BOMaterialConsumo))
        Dim oOpc As BOOpcoes = Nothing
        Try
            oOpc = New BOOpcoes
            oOpc.UseDB = eDatabases.MAT
            oOpc.InicializaConnection("Registro de Consumo", eGenero.Masculino)
            oOpc.IniciaTransacao()

            _fechamento.Salva(oOpc)
            For Each oMC As BOMaterialConsumo In listaConsumo
                oMC.Salva(oOpc)
            Next
            ' This line is reached only after every item has saved, because an exception from any
            ' Salva skips it.
            oOpc.CommitTransacao(True)
        Catch ex As Exception
            ' oOpc is still Nothing only if creating BOOpcoes failed. Otherwise the rollback is
            ' requested, and the bare Throw rethrows with the original stack.
            If Not (oOpc Is Nothing) Then oOpc.RollbackTransacao(True)
            Throw
        Finally
            ' This runs after either the commit or the rollback.
            oOpc.FinalizaConnection(True)
        End Try

    End Sub
End Class
