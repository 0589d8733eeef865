''' <summary>
''' Log entry for a removed active ingredient. It holds the CodMtp that was removed and the time of
''' removal, and CodMtp is its key.
''' </summary>
Public Class BOMaterialTipoPrimarioRemocao
    Protected Friend _Clone As BOMaterialTipoPrimarioRemocao

    Protected Friend _CodMtp As Nullable(Of Integer)
    Protected Friend _Datahora As Nullable(Of DateTime)
    Protected Friend _Tstamp As Nullable(Of Integer)

#Region "Propriedades do objeto"
    ''' <summary>
    ''' Identifica o MaterialTipoPrimario 
    ''' </summary>
    Public Property CodMtp As Nullable(Of Integer)
        Get
            Return _CodMtp
        End Get
        Set(value As Nullable(Of Integer))
            _CodMtp = value
        End Set
    End Property

    ''' <summary>
    ''' Postagem da exlusao
    ''' </summary>
    Public Property Datahora As Nullable(Of DateTime)
        Get
            Return _Datahora
        End Get
        Set(value As Nullable(Of DateTime))
            _Datahora = value
        End Set
    End Property

    ''' <summary>
    ''' Propriedade para controle de alteração de registro
    ''' </summary>
    Public Property Tstamp As Nullable(Of Integer)
        Get
            Return _Tstamp
        End Get
        Set(value As Nullable(Of Integer))
            _Tstamp = value
        End Set
    End Property
#End Region 'propiedades

    ''' <summary>
    ''' Clears all values and the clone.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodMtp = Nothing
        _Datahora = Nothing
        _Tstamp = Nothing

        _Clone = Nothing
    End Sub

#Region "Metodos gerador"
    ''' <summary>
    ''' Carrega um objeto do banco de dados a partir da sua chave primária
    ''' </summary>
    ''' <param name="CodMtp">Identifica o MaterialTipoPrimario </param>
    ''' <param name="Opcoes">Parâmetro opcional de acordo com o BOOpcoes</param>
    ''' <returns>Retorna False se o Codigo não foi encontrado</returns>
    Public Function Carrega(CodMtp As Integer, Optional Opcoes As BOOpcoes = Nothing) As Boolean
        ' Returns False when no log row has this CodMtp.
        Return DBMaterialTipoPrimarioRemocao.Carrega(Me, CodMtp, Opcoes)
    End Function

    ''' <summary>
    ''' Carrega um array de objetos do banco de dados a partir das chaves
    ''' </summary>
    ''' <param name="Filtro">Define filtros para o select</param>
    ''' <param name="Opcoes">Parâmetro opcional de acordo com o BOOpcoes</param>
    ''' <param name="MaxReg">Máximo de registros a serem carregados no array</param>
    Public Shared Function CarregaArray(Filtro As FiltroMaterialTipoPrimarioRemocao, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As BOMaterialTipoPrimarioRemocao()
        Return DBMaterialTipoPrimarioRemocao.CarregaArray(Filtro, Opcoes, MaxReg)
    End Function

    ''' <summary>
    ''' Retorna DataTable contendo as colunas ClassName,CodMtp,Datahora,Tstamp
    ''' </summary>
    ''' <param name="Filtro">Define filtros para o select</param>
    ''' <param name="Opcoes">Parâmetro opcional de acordo com o BOOpcoes</param>
    ''' <param name="MaxReg">Máximo de registros a serem carregados no array</param>
    Public Shared Function CarregaDT(Filtro As FiltroMaterialTipoPrimarioRemocao, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As DataTable
        Return DBMaterialTipoPrimarioRemocao.CarregaDT(Filtro, Opcoes, MaxReg)
    End Function

    ''' <summary>
    ''' Insere ou atualiza os dados do objeto no banco de dados
    ''' Atribui novo valor chave no objeto caso o mesmo não existia no banco de dados (insert)
    ''' </summary>
    ''' <param name="Opcoes">Parâmetro opcional de acordo com o BOOpcoes</param>
    Public Sub Salva(Optional Opcoes As BOOpcoes = Nothing)
        ' CodMtp is the only required field here. Datahora and Tstamp are not checked.
        If Not _CodMtp.HasValue Then Throw New ApplicationException("Cod Mtp: Campo obrigatório não preenchido.")

        DBMaterialTipoPrimarioRemocao.Salva(Me, Opcoes)
    End Sub

    ''' <summary>
    ''' Remove o registro do banco de dados
    ''' </summary>
    Public Sub Remove(Optional Opcoes As BOOpcoes = Nothing)
        ' Only a record with CodMtp set can be removed.
        If Not CodMtp.HasValue Then Throw New ApplicationException("Este registro ainda não foi salvo no banco de dados para poder ser removido.")
        DBMaterialTipoPrimarioRemocao.Remove(Me, Opcoes)
    End Sub

#End Region

    ''' <summary>
    ''' Removes log rows in bulk. At least one of Datahora, DatahoraI or DatahoraF must be set. A
    ''' filter with no date bound at all is refused before the database layer is called.
    ''' </summary>
    Public Shared Sub RemoveAll(Filtro As FiltroMaterialTipoPrimarioRemocao, Optional Opcoes As BOOpcoes = Nothing)
        If Filtro.Datahora Is Nothing AndAlso Filtro.DatahoraI Is Nothing AndAlso Filtro.DatahoraF Is Nothing Then
            Throw New ApplicationException("Data hora é um filtro obrigatório.")
        End If
        DBMaterialTipoPrimarioRemocao.RemoveAll(Filtro, Opcoes)
    End Sub
End Class
