''' <summary>
''' Holds a record of CodJcp, Nome, Tstamp and Ativo, and delegates loading, listing, saving and
''' deleting to DBJustificativaChecagemPrescricao. Nome is capped at 100 characters when assigned
''' and must be non-empty to save, and CodJcp marks a stored record for removal. IComparable orders
''' instances by Nome, so sorting an array or list of them orders them by that text.
''' BOFechamentoConsumo reaches this class through a cached reference whose CodJcp it compares
''' against its own CodJCP.
''' </summary>
Public Class BOJustificativaChecagemPrescricao
    Implements IComparable
    Protected Friend _CodJcp As Nullable(Of Integer)
    Protected Friend _Nome As String
    Protected Friend _Tstamp As Nullable(Of Integer)
    Protected Friend _Ativo As Nullable(Of Boolean)

#Region "Properties"


    Public Property CodJcp() As Nullable(Of Integer)
        Get
            Return _CodJcp
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodJcp = Value
        End Set
    End Property

    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal Value As String)
            ' The check counts characters: a 100-character name is kept, and 101 characters throw
            ' with the rejected value in the message.
            If (Value.Length > 100) Then Throw New ApplicationException(String.Format("Nome só pode aceitar valores de até 100 caracteres. O valor '{0}' não é válido.", Value))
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

    Public Property Ativo() As Nullable(Of Boolean)
        Get
            Return _Ativo
        End Get
        Set(ByVal Value As Nullable(Of Boolean))
            _Ativo = Value
        End Set
    End Property


#End Region

    Public Enum eJustificativasChecagemPrescricaoEspeciais
        RegistroCompletoFechamentoAutomatico = -1
    End Enum

    ''' <summary>
    ''' Nome becomes String.Empty, not Nothing, which is the value Salva rejects, so a cleared
    ''' object cannot be saved until Nome is set again.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodJcp = Nothing
        _Nome = String.Empty
        _Tstamp = Nothing
        _Ativo = Nothing
    End Sub

    Public Function Carrega(ByVal CodJcp As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBJustificativaChecagemPrescricao.Carrega(Me, CodJcp, Opcoes)
    End Function

    Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBJustificativaChecagemPrescricao.CarregaAK1(Me, FiltroNome, Opcoes)
    End Function

   
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, _
                                      ByVal Filtro As FiltroJustificativaChecagemPrescricao, _
                                      Optional ByVal Opcoes As BOOpcoes = Nothing, _
                                      Optional ByVal MaxReg As Integer = 0)

        ' Same call as CarregaListaAK1Excecao, with Nothing as the exception list. oList is typed
        ' Object and passed through untouched.
        DBJustificativaChecagemPrescricao.CarregaListaAK1Excecao(oList, Filtro, Nothing, Opcoes, MaxReg)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
                                             ByVal Filtro As FiltroJustificativaChecagemPrescricao, _
                                             ByVal oExceptionList As Object, _
                                             Optional ByVal Opcoes As BOOpcoes = Nothing, _
                                             Optional ByVal MaxReg As Integer = 0)

        DBJustificativaChecagemPrescricao.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, Opcoes, MaxReg)
    End Sub

    Public Shared Function CarregaArray(ByVal Filtro As FiltroJustificativaChecagemPrescricao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOJustificativaChecagemPrescricao()
        Return DBJustificativaChecagemPrescricao.CarregaArray(Filtro, Opcoes, MaxReg)
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroJustificativaChecagemPrescricao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
        Return DBJustificativaChecagemPrescricao.CarregaDT(Filtro, Opcoes, MaxReg)
    End Function

    Public Sub Salva(Optional ByVal Opcoes As BOOpcoes = Nothing)
        ' VB's = treats Nothing and String.Empty as equal, so both are rejected, while a name of
        ' only spaces passes.
        If Me._Nome = String.Empty Then _
           Throw New ApplicationException("Nome: Campo obrigatório não preenchido.")

        DBJustificativaChecagemPrescricao.Salva(Me, Opcoes)
    End Sub

    Public Sub Remove(Optional ByVal Opcoes As BOOpcoes = Nothing)
        ' CodJcp is the only field checked, so an unsaved object with a code set by hand reaches
        ' the data layer.
        If Not _CodJcp.HasValue Then _
           Throw New ApplicationException("Esta justificativa ainda não foi salva no banco de dados para poder ser removida.")

        DBJustificativaChecagemPrescricao.Remove(Me, Opcoes)
    End Sub

#Region "Structures"

    ''' <summary>
    ''' Comparador de objetos da classe
    ''' </summary>
    ''' <param name="obj">Objeto a ser comparado com a instância</param>
    ''' <returns>Retorna a diferença textual entre os nomes do objeto atual e do parâmetro</returns>
    Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        ' DirectCast throws InvalidCastException when obj is another type. A Nothing obj passes
        ' the cast but fails at o.Nome.
        Dim o As BOJustificativaChecagemPrescricao = DirectCast(obj, BOJustificativaChecagemPrescricao)

        ' String.CompareTo is culture-sensitive, and only the sign matters. For example, "A"
        ' against "B" is negative, so "A" sorts first.
        Return Me.Nome.CompareTo(o.Nome)
    End Function

#End Region

End Class
