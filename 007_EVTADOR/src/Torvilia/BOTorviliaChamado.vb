' Holds one TORVILIA_CHAMADOS row, a CodChamado and an IdAbertura, and passes every load, insert
' and remove to DBTorviliaChamado with the optional transaction unchanged. Insere and Remove check
' required fields first and raise ApplicationException with a label from ML.Valor. The data layer
' can then read those fields without its own null checks.
Imports TeldeRex

Namespace Torvilia
''' <remarks>    
''' Data de geração: 27/08/2018 11:40:20
'''</remarks>
Public Class BOTorviliaChamado
    '*************************************************************************
    'Propriedades internas do Objeto.
    '*************************************************************************
    Protected Friend _CodChamado As Nullable(Of Integer)
    Protected Friend _IdAbertura As Nullable(Of Guid)
    '*************************************************************************
    'Propriedades públicas do objeto.
    '*************************************************************************
    Public Property CodChamado() As Nullable(Of Integer)
        Get
            Return _CodChamado
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodChamado = Value
        End Set
    End Property

    Public Property IdAbertura() As Nullable(Of Guid)
        Get
            Return _IdAbertura
        End Get
        Set(ByVal Value As Nullable(Of Guid))
            _IdAbertura = Value
        End Set
    End Property

    '*************************************************************************
    ' Métodos do objeto
    '*************************************************************************
    'Método que carrega o objeto.
    Public Function Carrega(CodChamado As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        ' Fills this instance in place and returns False, leaving it unchanged, when no row has
        ' that code.
        Return DBTorviliaChamado.Carrega(Me, CodChamado, Trans)
    End Function
    'Método que carrega um Array de objetos.
    Public Shared Function CarregaArray(ByVal Filtro As FiltroTorviliaChamado, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOTorviliaChamado()
        Return DBTorviliaChamado.CarregaArray(Filtro, nMaxReg, Trans)
    End Function
    'Método para gravar o objeto no banco de dados.
    Public Sub Insere(Optional ByVal Trans As Object = Nothing)
        ' Both keys are required because the data layer reads CodChamado.Value and sends
        ' IdAbertura as given, so a missing value is rejected here with a readable message before
        ' any connection is opened.
        If Me._CodChamado Is Nothing Then
            Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmTorviliaChamadosColCod_Chamado")))
        End If

        If Me._IdAbertura Is Nothing Then
            Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmTorviliaChamadosColId_Abertura")))
        End If

        DBTorviliaChamado.Insere(Me, Trans)
    End Sub
    'Método para remover o objeto do banco de dados.
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Only CodChamado is checked because the delete matches on that column alone; a code with
        ' no row in the table passes this check and the delete simply affects nothing.
        If Me._CodChamado Is Nothing Then
            Throw New ApplicationException(String.Format("Este {0} ainda não foi salvo no banco de dados para poder ser removido.", ML.Valor("TabTORVILIA_CHAMADOSSingular")))
        End If

        DBTorviliaChamado.Remove(Me, Trans)
    End Sub

End Class
End Namespace
