''' <summary>
''' Holds one presentation record (active flag, code, name and timestamp) and hands every load,
''' list, save and remove request to DBApresentacao, passing itself or the filter through. Instance
''' loaders fill this object and return the data layer's Boolean result. The shared loaders return
''' lists, arrays or DataTables without using an instance. Salva needs a non-empty name and Remove
''' needs a code, so a record is normally loaded or saved before it is removed.
''' </summary>
Public Class BOApresentacao
#Region " Membros de Dados - Protegidos "

    Protected Friend _Clone As BOApresentacao
    Protected Friend _Ativo As Nullable(Of Boolean)
    Protected Friend _CodApresentacao As Nullable(Of Integer)
    Protected Friend _Nome As String
    Protected Friend _Tstamp As Nullable(Of Integer)
#End Region

#Region " Propriedades - Públicas "

    Public Property Ativo() As Nullable(Of Boolean)
        Get
            Return _Ativo
        End Get
        Set(ByVal Value As Nullable(Of Boolean))
            _Ativo = Value
        End Set
    End Property

    Public Property CodApresentacao() As Nullable(Of Integer)
        Get
            Return _CodApresentacao
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodApresentacao = Value
        End Set
    End Property

    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal Value As String)
            ' Rejects names longer than 100 characters before storing, so a 100-character name is
            ' kept and a 101-character one throws with the value quoted in the message.
            If Value.Length > 100 Then Throw New ApplicationException($"Nome só pode aceitar valores de até 100 caracteres. O valor '{Value}' não é válido.")
            _Nome = Value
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

#Region " Métodos - Públicos "

    ''' <summary>
    ''' Resets every field; _Nome goes to String.Empty rather than Nothing, and Salva treats either
    ''' as missing because VB compares a Nothing string as equal to String.Empty.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Ativo = Nothing
        _CodApresentacao = Nothing
        _Nome = String.Empty
        _Tstamp = Nothing
        _Clone = Nothing

    End Sub

    Public Overloads Function Carrega(CodApresentacao As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBApresentacao.Carrega(Me, CodApresentacao, Opcoes)
    End Function

    Public Overloads Function CarregaAK1(FiltroNome As String, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBApresentacao.CarregaAK1(Me, FiltroNome, Opcoes)
    End Function


    ''' <summary>
    ''' Same as CarregaListaAK1Excecao with no exception list; MaxReg 0 is the default and is passed
    ''' through unchanged to the data layer.
    ''' </summary>
    Public Overloads Shared Sub CarregaListaAK1(oList As Object, ByVal Filtro As FiltroApresentacao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0)
        DBApresentacao.CarregaListaAK1Excecao(oList, Filtro, Nothing, Opcoes, MaxReg)
    End Sub


    Public Overloads Shared Sub CarregaListaAK1Excecao(oList As Object, ByVal Filtro As FiltroApresentacao, oExceptionList As Object, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0)
        DBApresentacao.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, Opcoes, MaxReg)
    End Sub

    Public Overloads Shared Function CarregaArray(ByVal Filtro As FiltroApresentacao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOApresentacao()
        Return DBApresentacao.CarregaArray(Filtro, Opcoes, MaxReg)
    End Function

    Public Overloads Shared Function CarregaDT(ByVal Filtro As FiltroApresentacao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
        Return DBApresentacao.CarregaDT(Filtro, Opcoes, MaxReg)
    End Function

    Public Sub Salva(Optional ByVal Opcoes As BOOpcoes = Nothing)
        ' The required-name check runs before any database call, so an unnamed object never
        ' reaches DBApresentacao.Salva.
        If _Nome = String.Empty Then Throw New ApplicationException("Nome: Campo obrigatório não preenchido.")
        DBApresentacao.Salva(Me, Opcoes)
    End Sub

    Public Sub Remove(Optional ByVal Opcoes As BOOpcoes = Nothing)
        If Not (_CodApresentacao Is Nothing) Then
            DBApresentacao.Remove(Me, Opcoes)
        Else
            Throw New ApplicationException("Esta apresentação ainda não foi salva no banco de dados para poder ser removida.")
        End If
    End Sub

#End Region


End Class
