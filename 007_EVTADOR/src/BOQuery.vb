' Holds one query record (a query code, the custom-query code it belongs to, a number, a name, a
' mark flag and SQL text) and passes every load, list, save and remove operation to DBQuery. When
' the data layer has to fill or read this instance, the methods pass it to DBQuery. The only logic
' kept here is the choice of target database and the required-field checks that Salva and Remove
' run before calling DBQuery. Every method that takes an optional transaction object passes it to
' DBQuery unchanged.
Imports SyleNia
Imports TeldeRex

Public Class BOQuery
#Region "Propriedades e Variaveis"
    ''' <summary>
    ''' Backing field for CurrentDB, starting as Producao. The shared list loaders below don't use
    ''' it and take their own database argument instead.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property
    Protected Friend _Mark As Boolean
    Public Property mark() As Boolean
        Get
            Return _Mark
        End Get
        Set(ByVal Value As Boolean)
            _Mark = Value
        End Set
    End Property
    Protected Friend _Cod_Query As System.Nullable(Of Integer)
    Public Property CodQuery() As System.Nullable(Of Integer)
        Get
            Return _Cod_Query
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _Cod_Query = Value
        End Set
    End Property
    Protected Friend _Cod_Consulta_Customizada_BD As System.Nullable(Of Integer)
    Public Property Cod_Consulta_Customizada_BD() As System.Nullable(Of Integer)
        Get
            Return _Cod_Consulta_Customizada_BD
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _Cod_Consulta_Customizada_BD = Value
        End Set
    End Property
    Protected Friend _nome As String
    Public Property nome() As String
        Get
            Return _nome
        End Get
        Set(ByVal Value As String)

            _nome = Value

        End Set
    End Property
    Protected Friend _numero As System.Nullable(Of Integer)
    Public Property numero() As System.Nullable(Of Integer)
        Get
            Return _numero
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))

            _numero = Value

        End Set
    End Property
    Protected Friend _sql As String
    Public Property sql() As String
        Get
            Return _sql
        End Get
        Set(ByVal Value As String)

            _sql = Value

        End Set
    End Property

#End Region
    ''' <summary>
    ''' Resets only the SQL text to an empty string. The codes, number, name and mark keep their
    ''' current values.
    ''' </summary>
    Protected Sub ZeraObjeto()

        _sql = String.Empty

    End Sub

    ''' <summary>
    ''' Declared without a return type, so the result comes back as Object. Whatever
    ''' DBQuery.SelectMax yields for ConsultaID reaches the caller unchanged.
    ''' </summary>
    Public Shared Function SelectMax(ByVal ConsultaID As Integer, Optional ByVal Trans As Object = Nothing)

        Return DBQuery.SelectMax(ConsultaID, Trans)

    End Function

    Public Function Carrega(ByVal cod_query As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

        Return DBQuery.Carrega(Me, cod_query, Trans)

    End Function

    Public Function CarregaFK(ByVal Cod_consulta As System.Nullable(Of Integer), Optional ByVal Trans As Object = Nothing) As Boolean

        Return DBQuery.CarregaFK(Me, Cod_consulta, Trans)

    End Function

    ''' <summary>
    ''' Calls the exception-list variant with Nothing in that slot. Unlike CarregaLista below, the
    ''' default database here is DataWarehouse rather than Producao.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.DataWarehouse)

        DBQuery.CarregaListaAK1Excecao(oList, Nothing, nMaxReg, Trans, UseDB)

    End Sub

    Public Shared Sub CarregaLista(oList As Object, codCC As Integer, Optional Trans As Object = Nothing, Optional useDB As eDatabases = eDatabases.Producao)
        DBQuery.CarregaLista(oList, codCC, Trans, useDB)
    End Sub

    Public Function CarregaAK1(ByVal ConsultaId As Integer, ByVal Number As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

        Return DBQuery.CarregaAK1(Me, ConsultaId, Number, Trans)

    End Function

    Public Shared Function CarregaDT(ByVal CodConsulta As Integer) As DataTable
        Return DBQuery.CarregaDT(CodConsulta)
    End Function

    ''' <summary>
    ''' Declared without a return type, so the caller receives DBQuery.CarregaGrid's result as
    ''' Object. The instance's own fields are not used.
    ''' </summary>
    Public Function CarregaGrid(ByVal ConsultaID As Integer)
        Return DBQuery.CarregaGrid(ConsultaID)
    End Function

    ''' <summary>
    ''' Instance overload of the shared CarregaDT above. It ignores the instance's fields and passes
    ''' Filtro, the row cap and the transaction straight to DBQuery.
    ''' </summary>
    Public Function CarregaDT(ByVal Filtro As Integer, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Return DBQuery.CarregaDT(Filtro, nMaxReg, Trans)
    End Function

    Public Function CarregaDS(ByVal Filtro As Integer, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataSet
        Return DBQuery.CarregaDS(Filtro, nMaxReg, Trans)
    End Function


    ''' <summary>
    ''' Checks run in a fixed order: custom-query code, then number, then SQL text. Only the first
    ''' missing field is reported, and a Nothing or empty SQL string both fail. CodQuery and nome
    ''' are not required here. The catch rethrows with a bare Throw, which keeps the original stack
    ''' trace.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)

        Try
            If Me._Cod_Consulta_Customizada_BD Is Nothing Then
                Throw New ApplicationException("Nenhuma Consulta Selecionada!")
            End If

            If Me._numero Is Nothing Then
                Throw New ApplicationException("Number campo obrigatorio!")
            End If

            If String.IsNullOrEmpty(Me._sql) Then
                Throw New ApplicationException("SQL Campo Obrigatório!")
            End If

            DBQuery.Salva(Me, Trans)
        Catch EX As Exception
            Throw
        End Try
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)

        ' The number is checked before the query code, so when both are missing the "Number"
        ' message is the one raised. CodQuery is not checked before DBQuery.Remove runs.
        If Me._numero Is Nothing Then
            Throw New ApplicationException("Number campo obrigatorio!")
        ElseIf Me._Cod_Consulta_Customizada_BD Is Nothing Then
            Throw New ApplicationException("Query não selecionada!")
        End If

        DBQuery.Remove(Me, Trans)

    End Sub


End Class
