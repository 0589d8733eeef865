''' <summary>
''' Holds one removal record keyed by CodMt, with its Datahora and Tstamp, and forwards loading,
''' saving and deletion to DBMaterialTipoRemocao. Before each forward this class only checks
''' preconditions: Salva and Remove need CodMt set, and RemoveAll needs at least one date-time
''' filter. The static CarregaArray and CarregaDT pass the filter and MaxReg through unchanged.
''' </summary>
Public Class BOMaterialTipoRemocao
    'duplicação de registros para validação de alterações
    Protected Friend _Clone As BOMaterialTipoRemocao
    'Variaveis internas para as propriedades da tabela
    Protected Friend _CodMt As Int32?
    Protected Friend _Datahora As DateTime?
    Protected Friend _Tstamp As Int32?
#Region "Propriedades"

    Public Property CodMt() As Int32?
        Get
            Return _CodMt
        End Get
        Set(ByVal value As Int32?)
            _CodMt = value
        End Set
    End Property
    Public Property Datahora() As DateTime?
        Get
            Return _Datahora
        End Get
        Set(ByVal value As DateTime?)
            _Datahora = value
        End Set
    End Property
    Public Property Tstamp() As Int32?
        Get
            Return _Tstamp
        End Get
        Set(ByVal value As Int32?)
            _Tstamp = value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Clears every field, including _Clone, back to Nothing. It is Protected, so only this class
    ''' or a subclass can call it.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodMt = Nothing
        _Datahora = Nothing
        _Tstamp = Nothing
        _Clone = Nothing
    End Sub
    Public Function Carrega(ByVal CodMt As Int32, Optional Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBMaterialTipoRemocao.Carrega(Me, CodMt, Opcoes)
    End Function
    Public Shared Function CarregaArray(ByVal Filtro As FiltroMaterialTipoRemocao, _
                            Optional ByVal Opcoes As BOOpcoes = Nothing, _
                            Optional ByVal MaxReg As Integer = 0) As BOMaterialTipoRemocao()
        Return DBMaterialTipoRemocao.CarregaArray(Filtro, Opcoes, MaxReg)
    End Function
    Public Shared Function CarregaDT(ByVal Filtro As FiltroMaterialTipoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
        Return DBMaterialTipoRemocao.CarregaDT(Filtro, Opcoes, MaxReg)
    End Function
    Public Sub Salva(Optional Opcoes As BOOpcoes = Nothing)
        'Valida campos que não podem ser nulos no banco de dados.
        If Not _CodMt.HasValue Then
            Throw New System.ApplicationException("Cod Mt: Campo obrigatório não preenchido.")
        End If
        'Rotinas de INSERT/UPDATE alteradas para herdar transação.
        DBMaterialTipoRemocao.Salva(Me, Opcoes)
    End Sub
    ''' <summary>
    ''' Remove checks the same CodMt key that Salva requires, so an object never given a CodMt is
    ''' rejected before any database call.
    ''' </summary>
    Public Sub Remove(Optional Opcoes As BOOpcoes = Nothing)
        'Validação da chave
        If Not _CodMt.HasValue Then
            Throw New System.ApplicationException("Este registro ainda não foi salvo no banco de dados para poder ser removido.")
        End If
        DBMaterialTipoRemocao.Remove(Me, Opcoes)
    End Sub
    ''' <summary>
    ''' A filter with no date at all is refused here before it reaches the bulk delete. A filter
    ''' with only DatahoraF set, as BOMatRemocoes builds it, passes the check.
    ''' </summary>
    Public Shared Sub RemoveAll(ByVal Filtro As FiltroMaterialTipoRemocao, _
        Optional Opcoes As BOOpcoes = Nothing)
        If Not Filtro.Datahora.HasValue AndAlso Not Filtro.DatahoraI.HasValue AndAlso Not Filtro.DatahoraF.HasValue Then
            Throw New System.ApplicationException("Data hora é um filtro obrigatório.")
        End If
        DBMaterialTipoRemocao.RemoveAll(Filtro, Opcoes)
    End Sub
End Class
