Imports System.Data.SqlClient

Public Class BOAvaliacaoNova

    ''' <summary>
    ''' Database target that the Chamado and Paciente getters copy onto the reference objects they
    ''' create or reload. CurrentDB reads and writes this field, and ZeraObjeto does not reset it.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

    '--- CampoChave
    Protected Friend _CodAvaliacaoNova As Nullable(Of Integer)

    '--- Campo Chamado
    Protected Friend _CodChamado As Nullable(Of Integer)

    '--- Referência a outro Bo
    Protected Friend _refCodChamado As BOChamado

    '--- Campo Paciente
    Protected Friend _CodPaciente As Nullable(Of Integer)

    '--- Referência a outro Bo
    Protected Friend _refCodPaciente As BOPaciente

    '--- Campo Datahora
    Protected Friend _Datahora As Nullable(Of DateTime)

    '--- Campo Lido
    Protected Friend _Lido As Nullable(Of Boolean)

    '--- Campo Tstamp
    Protected Friend _Tstamp As Nullable(Of Integer)

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property

    Public Property CodAvaliacaoNova() As Nullable(Of Integer)
        Get
            Return _CodAvaliacaoNova
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodAvaliacaoNova = Value
        End Set
    End Property

    Public Property CodChamado() As Nullable(Of Integer)
        Get
            Return _CodChamado
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodChamado = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns a BOChamado kept in step with _CodChamado. The cached object is reused while its
    ''' CodChamado equals _CodChamado. Otherwise it is rebuilt or reloaded, so a caller who changes
    ''' CodChamado sees the new record on the next read.
    ''' </summary>
    Public ReadOnly Property Chamado() As BOChamado
        Get
            Dim Reset As Boolean = False

            If _refCodChamado Is Nothing Then
                _refCodChamado = New BOChamado
                _refCodChamado.CurrentDB = _DefaultDB
                Reset = True
            End If
            ' The checks stop at the first reason to reset. A missing code on either side counts
            ' as a mismatch, which also guards the .Value reads on the next lines.
            If Reset = False And Not _CodChamado.HasValue Then Reset = True
            If Reset = False And Not _refCodChamado.CodChamado.HasValue Then Reset = True
            If Reset = False Then
                ' Example: the cached object holds CodChamado 5 and _CodChamado was set to 7. 5 <>
                ' 7, so Reset is set and Carrega(7) runs below.
                If _refCodChamado.CodChamado.Value <> _CodChamado.Value Then Reset = True
            End If

            If Reset Then
                ' Without a code there is nothing to load, so the caller gets a fresh empty
                ' BOChamado instead of a stale one.
                If Not _CodChamado.HasValue Then
                    _refCodChamado = New BOChamado
                    _refCodChamado.CurrentDB = _DefaultDB
                Else
                    _refCodChamado.CurrentDB = _DefaultDB
                    ' The same instance is reloaded in place. CurrentDB is copied again first, so
                    ' a CurrentDB change made after the object was cached is used for this load.
                    _refCodChamado.Carrega(_CodChamado.Value)
                End If
            End If
            Return _refCodChamado
        End Get
    End Property

    Public Property CodPaciente() As Nullable(Of Integer)
        Get
            Return _CodPaciente
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodPaciente = Value
        End Set
    End Property

    ''' <summary>
    ''' Same caching rule as Chamado, keyed on _CodPaciente. For example, a cached patient 12 with
    ''' _CodPaciente still 12 is returned without a database call.
    ''' </summary>
    Public ReadOnly Property Paciente() As BOPaciente
        Get
            Dim Reset As Boolean = False

            If _refCodPaciente Is Nothing Then
                _refCodPaciente = New BOPaciente
                _refCodPaciente.CurrentDB = _DefaultDB
                Reset = True
            End If
            If Reset = False And Not _CodPaciente.HasValue Then Reset = True
            If Reset = False And Not _refCodPaciente.CodPaciente.HasValue Then Reset = True
            If Reset = False Then
                If _refCodPaciente.CodPaciente.Value <> _CodPaciente.Value Then Reset = True
            End If

            If Reset Then
                If Not _CodPaciente.HasValue Then
                    _refCodPaciente = New BOPaciente
                    _refCodPaciente.CurrentDB = _DefaultDB
                Else
                    _refCodPaciente.CurrentDB = _DefaultDB
                    _refCodPaciente.Carrega(_CodPaciente.Value)
                End If
            End If
            Return _refCodPaciente
        End Get
    End Property

    Public Property Datahora() As Nullable(Of DateTime)
        Get
            Return _Datahora
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            _Datahora = Value
        End Set
    End Property

    Public Property Lido() As Nullable(Of Boolean)
        Get
            Return _Lido
        End Get
        Set(ByVal Value As Nullable(Of Boolean))
            _Lido = Value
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

    ''' <summary>
    ''' Clears every record field and both cached references, so the next Chamado or Paciente read
    ''' starts from a new object.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodAvaliacaoNova = Nothing
        _CodChamado = Nothing
        _refCodChamado = Nothing
        _CodPaciente = Nothing
        _refCodPaciente = Nothing
        _Datahora = Nothing
        _Lido = Nothing
        _Tstamp = Nothing
    End Sub

    ''' <summary>
    ''' Fills this instance from DBAvaliacaoNova by primary key and returns that call's Boolean
    ''' result.
    ''' </summary>
    Public Function Carrega(ByVal CodAvaliacaoNova As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBAvaliacaoNova.Carrega(Me, CodAvaliacaoNova, Trans)
    End Function

    ''' <summary>
    ''' Looks the record up by patient code instead of primary key. NovaAvaliacao and AvaliacaoLida
    ''' use it to find the patient's existing record before deciding whether to insert or update.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodPaciente As Nullable(Of Integer),
                               Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBAvaliacaoNova.CarregaAK1(Me, CodPaciente, Trans)
    End Function

    ''' <summary>
    ''' Same query as CarregaListaAK1Excecao, with Nothing passed as the exception list.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroAvaliacaoNova, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        DBAvaliacaoNova.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroAvaliacaoNova, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        DBAvaliacaoNova.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, UseDB)
    End Sub

    Public Shared Function CarregaArray(ByVal Filtro As FiltroAvaliacaoNova, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOAvaliacaoNova()
        Return DBAvaliacaoNova.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroAvaliacaoNova, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Return DBAvaliacaoNova.CarregaDT(Filtro, nMaxReg, Trans, UseDB)
    End Function

    ''' <summary>
    ''' Private, so rows are written only through NovaAvaliacao and AvaliacaoLida. Chamado, Paciente
    ''' and Datahora must be set or an ApplicationException is thrown before any database call. Lido
    ''' and Tstamp may be empty.
    ''' </summary>
    Private Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Not _CodChamado.HasValue Then Throw New ApplicationException("Chamado : Campo obrigatório não preenchido.")
        If Not _CodPaciente.HasValue Then Throw New ApplicationException("Paciente : Campo obrigatório não preenchido.")
        If Not _Datahora.HasValue Then Throw New ApplicationException("Datahora: Campo obrigatório não preenchido.")
        DBAvaliacaoNova.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        '--- apaga um avaliacaonova no banco de dados.
        If Not _CodAvaliacaoNova.HasValue Then Throw New ApplicationException("Este avaliacaonova ainda não foi salvo no banco de dados para poder ser removido.")
        ' Both the key and Tstamp must be present. An object built in memory with only some fields
        ' set is rejected before DBAvaliacaoNova.Remove runs.
        If Not _Tstamp.HasValue Then Throw New ApplicationException("Este avaliacaonova ainda não foi salvo no banco de dados para poder ser removido.")
        DBAvaliacaoNova.Remove(Me, Trans)
    End Sub

    ''' <summary>
    ''' Records that a patient has a new evaluation from a call. The patient's existing record is
    ''' reused when one is found. Otherwise a new one is inserted.
    ''' </summary>
    Public Shared Sub NovaAvaliacao(ByVal CodChamado As Integer, ByVal CodPaciente As Integer, Optional ByVal Trans As Object = Nothing)
        Dim bo As New BOAvaliacaoNova
        If bo.CarregaAK1(CodPaciente, Trans) = True Then
            ' An existing record is changed only if it was already read. Then it is pointed at the
            ' new call, stamped with the current time and marked unread. If it is still unread,
            ' nothing is saved, and it keeps its original call and time.
            If bo.Lido.GetValueOrDefault(False) = True Then
                bo.CodChamado = CodChamado
                bo.Datahora = BOMisc.DataHoraAtual(Trans)
                bo.Lido = False
                bo.Salva(Trans)
            End If
        Else
            ' No record for this patient yet. Lido is left empty, which AvaliacaoLida treats as
            ' unread through GetValueOrDefault(False).
            bo.CodChamado = CodChamado
            bo.CodPaciente = CodPaciente
            bo.Datahora = BOMisc.DataHoraAtual(Trans)
            bo.Salva(Trans)
        End If
    End Sub

    ''' <summary>
    ''' Marks the patient's record as read. If no record is found, nothing happens.
    ''' </summary>
    Public Shared Sub AvaliacaoLida(ByVal CodPaciente As Integer, Optional trans As Object = Nothing)
        Dim bo As New BOAvaliacaoNova
        If bo.CarregaAK1(CodPaciente, trans) = True Then
            ' Both False and an empty Lido count as unread. A record that is already read is not
            ' saved again, so repeated calls write nothing.
            If bo.Lido.GetValueOrDefault(False) = False Then
                bo.Lido = True
                bo.Salva(trans)
            End If
        End If
    End Sub

End Class
