' Holds a record with CodFabricante, Datahora and Tstamp, and sends every load, save and delete to
' DBFabricanteRemocao, passing either this instance or a filter. The class itself only guards
' preconditions: a single save or removal needs CodFabricante, and a bulk removal needs some date
' bound on the filter. Property setters store values with no checks.
Option Strict On
Option Explicit On
Option Infer Off

Public Class BOFabricanteRemocao

    Protected Friend _Clone As BOFabricanteRemocao

    Protected Friend _CodFabricante As Nullable(Of Integer)
    Protected Friend _Datahora As Nullable(Of DateTime)
    Protected Friend _Tstamp As Nullable(Of Integer)

#Region "Properties"

    Public Property CodFabricante() As Nullable(Of Integer)
        Get
            Return _CodFabricante
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodFabricante = Value
        End Set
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

#End Region

    ''' <summary>
    ''' Sets every field, including _Clone, back to Nothing, so the instance holds no record.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodFabricante = Nothing
        _Datahora = Nothing
        _Tstamp = Nothing
        _Clone = Nothing
    End Sub

    ''' <summary>
    ''' Passes this instance and the key to the data layer and returns its Boolean as is.
    ''' </summary>
    Public Function Carrega(ByVal CodFabricante As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBFabricanteRemocao.Carrega(Me, CodFabricante, Opcoes)
    End Function

    Public Shared Function CarregaArray(ByVal Filtro As FiltroFabricanteRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOFabricanteRemocao()
        Return DBFabricanteRemocao.CarregaArray(Filtro, Opcoes, MaxReg)
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroFabricanteRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
        Return DBFabricanteRemocao.CarregaDT(Filtro, Opcoes, MaxReg)
    End Function

    ''' <summary>
    ''' Only CodFabricante is required, so Datahora and Tstamp may still be Nothing when the data
    ''' layer is called.
    ''' </summary>
    Public Sub Salva(Optional ByVal Opcoes As BOOpcoes = Nothing)
        If Not _CodFabricante.HasValue Then _
           Throw New ApplicationException("Cod Fabricante: Campo obrigatório não preenchido.")

        DBFabricanteRemocao.Salva(Me, Opcoes)
    End Sub

    ''' <summary>
    ''' CodFabricante is the only sign of a stored record here, so a code set by hand but never
    ''' saved also passes.
    ''' </summary>
    Public Sub Remove(Optional ByVal Opcoes As BOOpcoes = Nothing)
        If Not _CodFabricante.HasValue Then _
           Throw New ApplicationException("Este registro ainda não foi salvo no banco de dados para poder ser removido.")

        DBFabricanteRemocao.Remove(Me, Opcoes)
    End Sub

    ''' <summary>
    ''' At least one of Datahora, DatahoraI or DatahoraF must be set before the bulk delete runs.
    ''' For example, a filter with only DatahoraF set passes, and one with none of them throws.
    ''' </summary>
    Public Shared Sub RemoveAll(ByVal Filtro As FiltroFabricanteRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
        If Not Filtro.Datahora.HasValue AndAlso Not Filtro.DatahoraI.HasValue AndAlso Not Filtro.DatahoraF.HasValue Then _
           Throw New ApplicationException("Data hora é um filtro obrigatório.")

        DBFabricanteRemocao.RemoveAll(Filtro, Opcoes)
    End Sub

End Class
