Namespace SAPHGestao
''' <summary>
''' Objeto de negócio - SAPH_GESTAO_AUTORIZACAO.
''' </summary>
<Serializable()> _
Public Class BOSAPHGestaoAutorizacao

    ' Banco de dados default
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

#Region "Atributos internos"
    ''' <summary>
    ''' Nothing in any of these fields means the value was never set; Salva only insists on
    ''' CodUsuario, Instalacao and Datahora.
    ''' </summary>
    Protected Friend _CodGestaoAutorizacao As Nullable(Of Integer)
    Protected Friend _CodUsuario As Nullable(Of Integer)
    Protected Friend _CodUsuarioAutorizador As Nullable(Of Integer)
    Protected Friend _Datahora As Nullable(Of Date)
    Protected Friend _DatahoraAutorizacao As Nullable(Of Date)
    Protected Friend _DetalhesAutorizacao As String
    Protected Friend _Instalacao As String
    Protected Friend _Situacao As Nullable(Of Integer)
    Protected Friend _Tstamp As Nullable(Of Integer)
#End Region

#Region "Propriedades Públicas"
    ''' <summary>
    ''' Starts as eDatabases.Producao; nothing else in this class reads or changes the value.
    ''' </summary>
    Public Property [CurrentDB]() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal valor As eDatabases)
            _DefaultDB = valor
        End Set
    End Property
    Public Property [CodGestaoAutorizacao]() As Nullable(Of Integer)
        Get
            Return _CodGestaoAutorizacao
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodGestaoAutorizacao = value
        End Set
    End Property

    Public Property [CodUsuario]() As Nullable(Of Integer)
        Get
            Return _CodUsuario
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodUsuario = value
        End Set
    End Property

    ''' <summary>
    ''' CodUsuarioAutorizador and DatahoraAutorizacao are separate from CodUsuario and Datahora,
    ''' so a record can hold the request fields while these are still Nothing.
    ''' </summary>
    Public Property [CodUsuarioAutorizador]() As Nullable(Of Integer)
        Get
            Return _CodUsuarioAutorizador
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodUsuarioAutorizador = value
        End Set
    End Property

    Public Property [Datahora]() As Nullable(Of Date)
        Get
            Return _Datahora
        End Get
        Set(ByVal value As Nullable(Of Date))
            _Datahora = value
        End Set
    End Property

    Public Property [DatahoraAutorizacao]() As Nullable(Of Date)
        Get
            Return _DatahoraAutorizacao
        End Get
        Set(ByVal value As Nullable(Of Date))
            _DatahoraAutorizacao = value
        End Set
    End Property

    Public Property [DetalhesAutorizacao]() As String
        Get
            Return _DetalhesAutorizacao
        End Get
        Set(ByVal value As String)
            _DetalhesAutorizacao = value
        End Set
    End Property

    Public Property [Instalacao]() As String
        Get
            Return _Instalacao
        End Get
        Set(ByVal value As String)
            _Instalacao = value
        End Set
    End Property

    ''' <summary>
    ''' Situacao is a raw nullable Integer; no range is checked here.
    ''' </summary>
    Public Property [Situacao]() As Nullable(Of Integer)
        Get
            Return _Situacao
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _Situacao = value
        End Set
    End Property

    Public Property [Tstamp]() As Nullable(Of Integer)
        Get
            Return _Tstamp
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _Tstamp = value
        End Set
    End Property

#End Region

#Region "Construtor"
    Public Sub New()

    End Sub
#End Region

#Region "Métodos/Funções - Privados"
    ''' <summary>
    ''' Strings are reset to String.Empty rather than Nothing. Salva's IsNullOrWhiteSpace check
    ''' treats both alike, and a reset object fails Salva at the CodUsuario check first.
    ''' </summary>
    Protected Sub ZeraObjeto()
        Me._CodGestaoAutorizacao = Nothing
        Me._CodUsuario = Nothing
        Me._CodUsuarioAutorizador = Nothing
        Me._Datahora = Nothing
        Me._DatahoraAutorizacao = Nothing
        Me._DetalhesAutorizacao = String.Empty
        Me._Instalacao = String.Empty
        Me._Situacao = Nothing
        Me._Tstamp = Nothing

    End Sub

#End Region

#Region "Métodos/Funções - Públicos"

    ''' <summary>
    ''' Carrega um registro da tabela SAPH_GESTAO_AUTORIZACAO.
    ''' </summary>
    ''' <param name="Trans">Ponteiro da transação de banco de dados utilizada.</param>
    Public Overloads Function Carrega(ByVal CodGestaoAutorizacao As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        ' Passes Me so the data layer fills this instance; the Boolean is returned unchanged.
        Return DBSAPHGestaoAutorizacao.Carrega(Me, CodGestaoAutorizacao, Trans)

    End Function

    ''' <summary>
    ''' Método de carregamento de uma lista de objetos de SAPH_GESTAO_AUTORIZACAO.
    ''' </summary>
    ''' <param name="Filtro">Filtro a ser utilizado para extrair a lista do banco de dados.</param>
    ''' <param name="Trans">Ponteiro da transação de banco de dados utilizada.</param>
    ''' <remarks>Retorna uma array de objetos do tipo BOSAPHGestaoAutorizacao.</remarks>
    Public Overloads Shared Function CarregaArray(ByVal Filtro As FiltroSAPHGestaoAutorizacao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOSAPHGestaoAutorizacao()
        ' Filtro, nMaxReg and Trans are forwarded as given; the data layer decides what the
        ' default nMaxReg of 0 means.
        Return DBSAPHGestaoAutorizacao.CarregaArray(Filtro, nMaxReg, Trans)

    End Function

    ''' <summary>
    ''' Salva o registro da tabela SAPH_GESTAO_AUTORIZACAO.
    ''' </summary>
    ''' <param name="Trans">Ponteiro da transação de banco de dados utilizada.</param>
    Public Overloads Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' Valida os atributos NOT NULL
        If Not _CodUsuario.HasValue Then
            ' Checks run in this order and stop at the first missing field, so each call raises
            ' only one message.
            Throw New System.ApplicationException("Usuário: Campo obrigatório não preenchido.")
        End If
        ' IsNullOrWhiteSpace also rejects a value made only of spaces, not just Nothing or an
        ' empty string.
        If String.IsNullOrWhiteSpace(_Instalacao) Then
            Throw New System.ApplicationException("Instalacao: Campo obrigatório não preenchido.")
        End If
        If Not _Datahora.HasValue Then
            Throw New System.ApplicationException("Datahora: Campo obrigatório não preenchido.")
        End If
        ' Reached only after all three checks pass, so a validation failure never touches the
        ' database.
        DBSAPHGestaoAutorizacao.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' Método de remoção de um objeto do tipo BOSAPHGestaoAutorizacao.
    ''' </summary>
    ''' <param name="Trans">Ponteiro da transação de banco de dados utilizada.</param>
    Public Overloads Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Unlike Salva, no field is checked before the object is handed to the data layer.
        DBSAPHGestaoAutorizacao.Remove(Me, Trans)
    End Sub

#End Region

End Class
End Namespace
