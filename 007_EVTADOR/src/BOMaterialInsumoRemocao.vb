' Holds a record keyed by CodMi with a date-time and passes all persistence to
' DBMaterialInsumoRemocao. Single-record save and delete both require CodMi. The shared RemoveAll
' bulk delete refuses to run unless its filter has at least one date-time bound.
Imports System
Imports System.Collections.Generic
Imports System.Data

Public Class BOMaterialInsumoRemocao

    Protected Friend _Clone As BOMaterialInsumoRemocao

    Protected Friend _CodMi As Nullable(Of Int32)
    Protected Friend _Datahora As Nullable(Of DateTime)
    Protected Friend _Tstamp As Nullable(Of Int32)

#Region "Propriedades"

    Public Property CodMi() As Nullable(Of Int32)
        Get
            Return Me._CodMi
        End Get
        Set(ByVal value As Nullable(Of Int32))
            Me._CodMi = value
        End Set
    End Property

    Public Property Datahora() As Nullable(Of DateTime)
        Get
            Return Me._Datahora
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            Me._Datahora = value
        End Set
    End Property

    Public Property Tstamp() As Nullable(Of Int32)
        Get
            Return Me._Tstamp
        End Get
        Set(ByVal value As Nullable(Of Int32))
            Me._Tstamp = value
        End Set
    End Property

#End Region

#Region "Métodos"

    ''' <summary>
    ''' Resets every field, including _Clone, to Nothing.
    ''' </summary>
    Protected Sub ZeraObjeto()
        Me._CodMi = Nothing
        Me._Datahora = Nothing
        Me._Tstamp = Nothing

        Me._Clone = Nothing
    End Sub

    Public Function Carrega(ByVal CodMi As Int32, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBMaterialInsumoRemocao.Carrega(Me, CodMi, Opcoes)
    End Function

    Public Shared Function CarregaArray(ByVal Filtro As FiltroMaterialInsumoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Int32 = 0) As BOMaterialInsumoRemocao()
        Return DBMaterialInsumoRemocao.CarregaArray(Filtro, Opcoes, MaxReg)
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroMaterialInsumoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Int32 = 0) As DataTable
        Return DBMaterialInsumoRemocao.CarregaDT(Filtro, Opcoes, MaxReg)
    End Function

    ''' <summary>
    ''' CodMi is the only required field, so a record with an empty Datahora passes this check.
    ''' </summary>
    Public Sub Salva(Optional ByVal Opcoes As BOOpcoes = Nothing)
        If Not _CodMi.HasValue Then Throw New ApplicationException("Cod Mi: Campo obrigatório não preenchido.")
        DBMaterialInsumoRemocao.Salva(Me, Opcoes)
    End Sub

    Public Sub Remove(Optional ByVal Opcoes As BOOpcoes = Nothing)
        If Not Me._CodMi.HasValue Then Throw New ApplicationException("Este registro ainda não foi salvo no banco de dados para poder ser removido.")
        DBMaterialInsumoRemocao.Remove(Me, Opcoes)
    End Sub

    Public Shared Sub RemoveAll(ByVal Filtro As FiltroMaterialInsumoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
        ' At least one of Datahora, DatahoraI or DatahoraF must be set, so a filter with only
        ' other criteria cannot reach the bulk delete. Example: setting just DatahoraF passes;
        ' leaving all three empty throws before the database is touched.
        If Not Filtro.Datahora.HasValue AndAlso Not Filtro.DatahoraI.HasValue AndAlso Not Filtro.DatahoraF.HasValue Then Throw New ApplicationException("Data hora é um filtro obrigatório.")
        DBMaterialInsumoRemocao.RemoveAll(Filtro, Opcoes)
    End Sub

#End Region

End Class
