Imports System.Data.SqlClient

Public Class BOUsuarioLogado

    ''' <summary>
    ''' Idle limit used by Expirou. A gap of exactly 30 seconds does not count as expired, because
    ''' the comparison is strictly greater.
    ''' </summary>
    Private Const TEMPO_PARA_DESLOGADO_SEGUNDOS As Integer = 30

    ''' <summary>
    ''' Database target copied onto the BOUsuario created or reloaded by the Usuario getter.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

    '--- CampoChave
    Protected Friend _CodUsuarioLogado As Nullable(Of Integer)

    '--- Campo Usuário
    Protected Friend _CodUsuario As Nullable(Of Integer)

    '--- Referência a outro Bo
    Protected Friend _refCodUsuario As BOUsuario

    '--- Campo Datahora
    Protected Friend _Datahora As Nullable(Of DateTime)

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

    Public Property CodUsuarioLogado() As Nullable(Of Integer)
        Get
            Return _CodUsuarioLogado
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodUsuarioLogado = Value
        End Set
    End Property

    Public Property CodUsuario() As Nullable(Of Integer)
        Get
            Return _CodUsuario
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodUsuario = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns a BOUsuario kept in step with _CodUsuario. The cached object is reused only while
    ''' its CodUsuario matches. A missing code gives a fresh empty object, and a different code
    ''' reloads the same instance.
    ''' </summary>
    Public ReadOnly Property Usuario() As BOUsuario
        Get
            Dim Reset As Boolean = False

            If _refCodUsuario Is Nothing Then
                _refCodUsuario = New BOUsuario
                _refCodUsuario.CurrentDB = _DefaultDB
                Reset = True
            End If
            If Reset = False And Not _CodUsuario.HasValue Then Reset = True
            If Reset = False And Not _refCodUsuario.CodUsuario.HasValue Then Reset = True
            If Reset = False Then
                ' Example: cached user 3 and _CodUsuario changed to 8. The codes differ, so
                ' Carrega(8) runs on the cached instance.
                If _refCodUsuario.CodUsuario.Value <> _CodUsuario.Value Then Reset = True
            End If

            If Reset Then
                If Not _CodUsuario.HasValue Then
                    _refCodUsuario = New BOUsuario
                    _refCodUsuario.CurrentDB = _DefaultDB
                Else
                    _refCodUsuario.CurrentDB = _DefaultDB
                    ' CurrentDB is copied before loading, so the current database setting applies
                    ' even to a previously cached object.
                    _refCodUsuario.Carrega(_CodUsuario.Value)
                End If
            End If
            Return _refCodUsuario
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

    Public Property Tstamp() As Nullable(Of Integer)
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _Tstamp = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets all record fields and the cached user reference, leaving _DefaultDB as it was.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodUsuarioLogado = Nothing
        _CodUsuario = Nothing
        _refCodUsuario = Nothing
        _Datahora = Nothing
        _Tstamp = Nothing
    End Sub

    Public Function Carrega(ByVal CodUsuarioLogado As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBUsuarioLogado.Carrega(Me, CodUsuarioLogado, Trans)
    End Function

    ''' <summary>
    ''' Looks up the row by its alternate key. MarcaUsuarioLogado passes a user code here to find
    ''' that user's existing row.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodPaciente As Nullable(Of Integer),
                               Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBUsuarioLogado.CarregaAK1(Me, CodPaciente, Trans)
    End Function

    ''' <summary>
    ''' Same as CarregaListaAK1Excecao with Nothing as the exception list.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroUsuarioLogado, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        DBUsuarioLogado.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroUsuarioLogado, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        DBUsuarioLogado.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, UseDB)
    End Sub

    Public Shared Function CarregaArray(ByVal Filtro As FiltroUsuarioLogado, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOUsuarioLogado()
        Return DBUsuarioLogado.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroUsuarioLogado, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Return DBUsuarioLogado.CarregaDT(Filtro, nMaxReg, Trans, UseDB)
    End Function

    ''' <summary>
    ''' Private, so rows are saved only through MarcaUsuarioLogado. A missing user or Datahora
    ''' raises an ApplicationException before DBUsuarioLogado.Salva is called.
    ''' </summary>
    Private Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Not _CodUsuario.HasValue Then Throw New ApplicationException("Usuário : Campo obrigatório não preenchido.")
        If Not _Datahora.HasValue Then Throw New ApplicationException("Datahora: Campo obrigatório não preenchido.")
        DBUsuarioLogado.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        '--- apaga um usuario logado no banco de dados.
        If Not _CodUsuarioLogado.HasValue Then Throw New ApplicationException("Este usuário logado ainda não foi salvo no banco de dados para poder ser removido.")
        ' Key and Tstamp are both required. Without them the row is treated as never saved, and
        ' the removal is refused before reaching the database.
        If Not _Tstamp.HasValue Then Throw New ApplicationException("Este usuário logado ainda não foi salvo no banco de dados para poder ser removido.")
        DBUsuarioLogado.Remove(Me, Trans)
    End Sub

    ''' <summary>
    ''' Records activity for a user by updating that user's row, or creating it when absent.
    ''' Datahora becomes the current time from BOMisc, which Expirou later compares against.
    ''' </summary>
    Public Shared Sub MarcaUsuarioLogado(ByVal CodUsuario As Integer, Optional ByVal Trans As Object = Nothing)
        Dim bo As New BOUsuarioLogado

        ' When the lookup fails, only CodUsuario is filled, so the following Salva writes a new
        ' row. When it succeeds, the loaded row is updated.
        If Not bo.CarregaAK1(CodUsuario, Trans) Then
            bo.CodUsuario = CodUsuario
        End If

        ' Runs on both paths, so an existing row's time is refreshed and a new row gets its first
        ' time.
        bo.Datahora = BOMisc.DataHoraAtual(Trans)

        bo.Salva(Trans)
    End Sub


    ''' <summary>
    ''' Tells whether more than TEMPO_PARA_DESLOGADO_SEGUNDOS have passed since Datahora. Datahora
    ''' must have a value, or reading .Value throws InvalidOperationException.
    ''' </summary>
    Public Function Expirou(ByVal agora As Date) As Boolean
        ' Example: Datahora 10:00:00. At agora 10:00:31 the gap is 31 s, so the result is True. At
        ' 10:00:30 the result is False. If agora is earlier than Datahora, the gap is negative and
        ' the result is False.
        Return agora.Subtract(Me.Datahora.Value).TotalSeconds > TEMPO_PARA_DESLOGADO_SEGUNDOS
    End Function
End Class
