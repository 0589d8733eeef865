' Holds one slot: a numbered SQL fragment belonging to a query, with a dependency string. Every
' load, save and remove is handed to DBSlot, and the list load to DBQuery, along with an optional
' transaction object passed through as Object. Setters only store their value, except for the
' length limit on sqlpart, and Salva and Remove check their required fields before handing off.
Imports TeldeRex
Imports TeldeRex.SQLOld
Imports SAPHDB
Imports System.Data

Public Class BOSlot

    '''<summary>
    ''' Explicação: Os Bancos utilizados nesta Classe Estão serão setados a partir das Queries.</summary>
    ''' <remarks>Default: Producao</remarks>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

#Region "Propriedades"
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property
    ''' <summary>
    ''' Protected Friend lets subclasses and other code in the assembly set these fields directly,
    ''' without the property setters.
    ''' </summary>
    Protected Friend _cod_slot As Nullable(Of Integer)
    Public Property codslot() As Nullable(Of Integer)
        Get
            Return _cod_slot
        End Get
        Set(value As Nullable(Of Integer))
            _cod_slot = value
        End Set
    End Property

    Protected Friend _cod_query As Nullable(Of Integer)
    Public Property codquery() As Nullable(Of Integer)
        Get
            Return _cod_query
        End Get
        Set(value As Nullable(Of Integer))
            _cod_query = value
        End Set
    End Property

    Protected Friend _numero As Nullable(Of Integer)
    Public Property numero() As Nullable(Of Integer)
        Get
            Return _numero
        End Get
        Set(value As Nullable(Of Integer))
            _numero = value
        End Set
    End Property

    Protected Friend _sqlpart As String
    Public Property sqlpart() As String
        Get
            Return _sqlpart
        End Get
        Set(value As String)
            ' A string of 2000 characters is stored, while one of 2001 throws with the whole value
            ' in the message; assigning Nothing throws a NullReferenceException from .Length
            ' instead.
            If value.Length > 2000 Then
                Throw New ApplicationException(String.Format("Comando só pode aceitar valores de até 2000 caracteres. O valor '{0}' não é válido.", value))
            End If
            _sqlpart = value
        End Set
    End Property

    Protected Friend _Depends As String
    Public Property depends() As String
        Get
            Return _Depends
        End Get
        Set(value As String)
            _Depends = value
        End Set
    End Property

    ''' <summary>
    ''' Only the fragment is reset; the query, number, depends and slot code keep their values, so a
    ''' later Salva stops at the SqlPart check.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _sqlpart = String.Empty
    End Sub

    'Rotina Cria Para Atualizar a Query em memória Pois !! Aparentemente só executa a Query mas não a carrega na memória porque a imagem dela continua padrão (0).. 
    Public Shared Function SelectMax(ByVal QueryID As Integer, Optional ByVal Trans As Object = Nothing)
        Return DBSlot.SelectMax(QueryID, Trans)
    End Function

#End Region

#Region "Métodos Padrões"

    Public Function Carrega(ByVal SlotId As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBSlot.Carrega(Me, SlotId, Trans)
    End Function 'Carrega

    ''' <summary>
    ''' Being Shared, it cannot use CurrentDB; the database comes from UseDB, which defaults to
    ''' DataWarehouse, and nMaxReg of 0 is passed through unchanged.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.DataWarehouse)
        DBQuery.CarregaListaAK1Excecao(oList, Nothing, nMaxReg, Trans, UseDB)
    End Sub

    Public Function CarregaAK1(ByVal QueryId As Integer, ByVal Number As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBSlot.CarregaAK1(Me, QueryId, Number, Trans)
    End Function 'Carrega

    ''' <summary>
    ''' A call with a single Integer binds here, not to the instance overload below, because Visual
    ''' Basic prefers the candidate that needs no omitted optional arguments.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal queryID As Integer) As DataTable
        Return DBSlot.CarregaDT(queryID)
    End Function 'CarregaDT

    Public Function CarregaDT(ByVal Filtro As Integer, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Return DBSlot.CarregaDT(Filtro, nMaxReg, Trans)
    End Function 'CarregaDT

    Public Function CarregaDS(ByVal Filtro As Integer, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataSet
        Return DBSlot.CarregaDS(Filtro, nMaxReg, Trans)
    End Function 'CarregaDS

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' The checks run in this order and the first missing field throws, so an empty object
        ' reports the missing query; codslot is not checked.
        If Not _cod_query.HasValue Then Throw New ApplicationException("Nenhuma query foi carregada para incluir Slots")
        If Not _numero.HasValue Then Throw New ApplicationException("Campo Number Obrigatório")
        If String.IsNullOrEmpty(_Depends) Then Throw New ApplicationException("Campo Depends Obrigatório!")
        If String.IsNullOrEmpty(_sqlpart) Then Throw New ApplicationException("Campo SqlPart Obrigatório")
        DBSlot.Salva(Me, Trans)
    End Sub 'Salva

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Only the query code is required; the message is the first ML.Valor text with the
        ' lower-cased second one inserted into it.
        If Not _cod_query.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabACESSOSSingular").ToLower))
        DBSlot.Remove(Me, Trans)
    End Sub

#End Region
End Class
