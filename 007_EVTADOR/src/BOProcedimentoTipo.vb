' Represents a named type with an active flag, a nullable integer key and a Tstamp, and delegates
' all database work to DBProcedimentoTipo. Besides loading by key, it can load by name through
' CarregaAK1 and fill a caller-supplied list, optionally leaving out entries named in an exception
' list. Nome is length-checked on every assignment and required on save. Remove requires the key,
' so an object must have been given or loaded a key before it can be deleted.
Imports System.Data.SqlClient
Imports System.Data.OleDb

Public Class BOProcedimentoTipo
    '==============================================================================
    'Atributos para otimização
    '==============================================================================
    Protected Friend _Clone As BOProcedimentoTipo
    '==============================================================================
    'Atributos estruturais para o banco de dados...
    '==============================================================================
    Protected Friend _Ativo As Nullable(Of Boolean)
    ''' <summary>
    ''' Assembly-visible like the other fields, so the data-access class can set the key directly
    ''' after a load or insert.
    ''' </summary>
    Protected Friend _CodProcedimentoTipo As Nullable(Of Int32)
    Protected Friend _Nome As String
    Protected Friend _Tstamp As Nullable(Of Int32)
    '==============================================================================
    'Construtores...
    '==============================================================================
    Public Sub New()

    End Sub
    '==============================================================================
    'Propriedades públicas...
    '==============================================================================
    Public Property Ativo() As Nullable(Of Boolean)
        Get
            Return _Ativo
        End Get
        Set(ByVal Value As Nullable(Of Boolean))
            _Ativo = Value
        End Set
    End Property
    Public Property CodProcedimentoTipo() As Nullable(Of Int32)
        Get
            Return _CodProcedimentoTipo
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _CodProcedimentoTipo = Value
        End Set
    End Property
    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal Value As String)
            ' Anything over 100 characters is rejected: a 100-character name is stored, a
            ' 101-character one throws with the value quoted in the message. Assigning Nothing
            ' raises a NullReferenceException, because Length is read first.
            If Value.Length > 100 Then Throw New ApplicationException(String.Format("Nome só pode aceitar valores de até 100 caracteres. O valor '{0}' não é válido.", Value))
            _Nome = Value
        End Set
    End Property
    Public Property Tstamp() As Nullable(Of Int32)
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _Tstamp = Value
        End Set
    End Property
    '==============================================================================
    'Métodos públicos...
    '==============================================================================
    Protected Sub ZeraObjeto()
        _Ativo = Nothing
        _CodProcedimentoTipo = Nothing
        ' Unlike the nullable fields, Nome is reset to String.Empty, a value that Salva treats as
        ' not filled in.
        _Nome = String.Empty
        _Tstamp = Nothing
        _Clone = Nothing
    End Sub

    Public Function Carrega(ByVal CodProcedimentoTipo As Int32, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBProcedimentoTipo.Carrega(Me, CodProcedimentoTipo, Opcoes)
    End Function

    ''' <summary>
    ''' Looks up by name rather than key; FiltroNome and Opcoes go straight to
    ''' DBProcedimentoTipo.CarregaAK1, and its Boolean result is returned.
    ''' </summary>
    Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBProcedimentoTipo.CarregaAK1(Me, FiltroNome, Opcoes)
    End Function

    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroProcedimentoTipo, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0)
        ' Shares the data-access path of CarregaListaAK1Excecao, passing Nothing as the exception
        ' list. oList is typed Object, so which list types are accepted is decided by the
        ' data-access class.
        DBProcedimentoTipo.CarregaListaAK1Excecao(oList, Filtro, Nothing, Opcoes, MaxReg)
    End Sub
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroProcedimentoTipo, ByVal oExceptionList As Object, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0)
        ' Same as CarregaListaAK1, but the caller's oExceptionList is forwarded so the data-access
        ' class can use it when filling oList.
        DBProcedimentoTipo.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, Opcoes, MaxReg)
    End Sub

    Public Shared Function CarregaArray(ByVal Filtro As FiltroProcedimentoTipo, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOProcedimentoTipo()
        Return DBProcedimentoTipo.CarregaArray(Filtro, Opcoes, MaxReg)
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroProcedimentoTipo, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
        Return DBProcedimentoTipo.CarregaDT(Filtro, Opcoes, MaxReg)
    End Function

    Public Sub Salva(Optional ByVal Opcoes As BOOpcoes = Nothing)
        ' VB string equality treats Nothing and String.Empty as equal, so this rejects both an
        ' unset and an empty Nome, while a name of only spaces passes.
        If _Nome = String.Empty Then Throw New ApplicationException("Nome: Campo obrigatório não preenchido.")
        DBProcedimentoTipo.Salva(Me, Opcoes)
    End Sub
    Public Sub Remove(Optional ByVal Opcoes As BOOpcoes = Nothing)
        ' Only the key is checked before removal; Ativo and Nome play no part.
        If Not _CodProcedimentoTipo.HasValue Then Throw New ApplicationException("Este tipo de procedimento ainda não foi salvo no banco de dados para poder ser removido.")
        DBProcedimentoTipo.Remove(Me, Opcoes)
    End Sub
End Class
