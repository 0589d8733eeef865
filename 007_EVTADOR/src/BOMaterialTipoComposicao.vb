''' <summary>
''' Links one material (CodMt) to one active ingredient (CodMtp), with a quantity in a unit. The key
''' is CodMtc.
''' </summary>
Public Class BOMaterialTipoComposicao
    Protected Friend _CodMt As Nullable(Of Integer)
    Protected Friend _refCodMt As BOMaterialTipo
    Protected Friend _CodMtc As Nullable(Of Integer)
    Protected Friend _CodMtp As Nullable(Of Integer)
    Protected Friend _refCodMtp As BOMaterialTipoPrimario
    Protected Friend _CodUm As Nullable(Of Integer)
    Protected Friend _refCodUm As BOUnidadeMetrica
    Protected Friend _Quantidade As Nullable(Of Decimal)
    Protected Friend _Tstamp As Nullable(Of Integer)

#Region "Propriedades do objeto"
    ''' <summary>
    ''' Identifica o tipo de material 
    ''' </summary>
    Public Property CodMt As Nullable(Of Integer)
        Get
            Return _CodMt
        End Get
        Set(value As Nullable(Of Integer))
            _CodMt = value
        End Set
    End Property

    ''' <summary>
    ''' Loaded on demand, always from the MAT database. It is reloaded when the cache is missing,
    ''' when either code is empty, or when the codes differ. With no CodMt, an empty object is
    ''' returned without a database call. The result of Carrega is not checked.
    ''' </summary>
    Public ReadOnly Property MaterialTipo As BOMaterialTipo
        Get
            Dim carregar As Boolean = False

            If _refCodMt Is Nothing Then
                _refCodMt = New BOMaterialTipo()
                carregar = True
            End If

            If Not carregar And Not _CodMt.HasValue Then
                carregar = True
            End If

            If Not carregar And Not _refCodMt.CodMt.HasValue Then
                carregar = True
            End If

            If Not carregar Then
                ' Both codes have values here, so .Value cannot throw.
                If _refCodMt.CodMt.Value <> _CodMt.Value Then
                    carregar = True
                End If
            End If

            If carregar Then
                If Not _CodMt.HasValue Then
                    _refCodMt = New BOMaterialTipo()
                Else
                    _refCodMt.Carrega(_CodMt.Value, New BOOpcoes() With {.UseDB = eDatabases.MAT})
                End If
            End If

            Return _refCodMt
        End Get
    End Property

    ''' <summary>
    ''' Identifica o tipo de materialtipocomposicao 
    ''' </summary>
    Public Property CodMtc As Nullable(Of Integer)
        Get
            Return _CodMtc
        End Get
        Set(value As Nullable(Of Integer))
            _CodMtc = value
        End Set
    End Property

    ''' <summary>
    ''' Identifica o tipo de MaterialTipoPrimario 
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
    ''' Same on-demand load, keyed by CodMtp.
    ''' </summary>
    Public ReadOnly Property MaterialTipoPrimario As BOMaterialTipoPrimario
        Get
            Dim carregar As Boolean = False

            If _refCodMtp Is Nothing Then
                _refCodMtp = New BOMaterialTipoPrimario()
                carregar = True
            End If

            If Not carregar And Not _CodMtp.HasValue Then
                carregar = True
            End If

            If Not carregar And Not _refCodMtp.CodMtp.HasValue Then
                carregar = True
            End If

            If Not carregar Then
                If _refCodMtp.CodMtp.Value <> _CodMtp.Value Then
                    carregar = True
                End If
            End If

            If carregar Then
                If Not _CodMtp.HasValue Then
                    _refCodMtp = New BOMaterialTipoPrimario()
                Else
                    _refCodMtp.Carrega(_CodMtp.Value, New BOOpcoes() With {.UseDB = eDatabases.MAT})
                End If
            End If

            Return _refCodMtp
        End Get
    End Property

    ''' <summary>
    '''  Identifica o Tipo da Unidade de Medida 
    ''' </summary>
    Public Property CodUm As Nullable(Of Integer)
        Get
            Return _CodUm
        End Get
        Set(value As Nullable(Of Integer))
            _CodUm = value
        End Set
    End Property

    ''' <summary>
    ''' Same on-demand load, keyed by CodUm.
    ''' </summary>
    Public ReadOnly Property UnidadeMetrica As BOUnidadeMetrica
        Get
            Dim carregar As Boolean = False

            If _refCodUm Is Nothing Then
                _refCodUm = New BOUnidadeMetrica()
                carregar = True
            End If

            If Not carregar And Not _CodUm.HasValue Then
                carregar = True
            End If

            If Not carregar And Not _refCodUm.CodUm.HasValue Then
                carregar = True
            End If

            If Not carregar Then
                If _refCodUm.CodUm.Value <> _CodUm.Value Then
                    carregar = True
                End If
            End If

            If carregar Then
                If Not _CodUm.HasValue Then
                    _refCodUm = New BOUnidadeMetrica()
                Else
                    _refCodUm.Carrega(_CodUm.Value, New BOOpcoes() With {.UseDB = eDatabases.MAT})
                End If
            End If

            Return _refCodUm
        End Get
    End Property

    Public Property Quantidade As Nullable(Of Decimal)
        Get
            Return _Quantidade
        End Get
        Set(value As Nullable(Of Decimal))
            _Quantidade = value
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
    ''' Clears all values and cached references. The next read of a reference property loads it
    ''' again.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodMt = Nothing
        _refCodMt = Nothing
        _CodMtc = Nothing
        _CodMtp = Nothing
        _refCodMtp = Nothing
        _CodUm = Nothing
        _refCodUm = Nothing
        _Quantidade = Nothing
        _Tstamp = Nothing
    End Sub

#Region "Metodos gerador"
    ''' <summary>
    ''' Carrega um objeto do banco de dados a partir da sua chave primária
    ''' </summary>
    ''' <param name="CodMtc">Identifica o tipo de materialtipocomposicao </param>
    ''' <param name="Opcoes">Parâmetro opcional de acordo com o BOOpcoes</param>
    ''' <returns>Retorna False se o Codigo não foi encontrado</returns>
    Public Function Carrega(CodMtc As Integer, Optional Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBMaterialTipoComposicao.Carrega(Me, CodMtc, Opcoes)
    End Function

    ''' <summary>
    ''' Carrega um objeto do banco de dados a partir das chaves
    ''' </summary>
    ''' <param name="CodMt">Identifica o tipo de material </param>
    ''' <param name="CodMtp">Identifica o tipo de MaterialTipoPrimario </param>
    ''' <param name="Opcoes">Parâmetro opcional de acordo com o BOOpcoes</param>
    ''' <returns>Retorna False se o Codigo não foi encontrado</returns>
    Public Function CarregaAK1(CodMt As Nullable(Of Integer), CodMtp As Nullable(Of Integer), Optional Opcoes As BOOpcoes = Nothing) As Boolean
        ' Looks up by the pair of material and ingredient. Returns False when no row matches.
        Return DBMaterialTipoComposicao.CarregaAK1(Me, CodMt, CodMtp, Opcoes)
    End Function

    ''' <summary>
    ''' Carrega uma lista a partir de um array contendo chaves primárias vindas de outra fonte
    ''' </summary>
    ''' <param name="oList">Objeto TrueList à ser carregado</param>
    ''' <param name="Filtro">Filtro a ser usado para a consulta dos Ids</param>
    ''' <param name="Opcoes">Parâmetro opcional de acordo com o BOOpcoes</param>
    ''' <param name="MaxReg">Máximo de registros a serem carregados na lista</param>
    Public Shared Sub CarregaListaAK1(oList As Object, Filtro As FiltroMaterialTipoComposicao, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0)
        ' Same as CarregaListaAK1Excecao with no exception list.
        EVTADOR.DBMaterialTipoComposicao.CarregaListaAK1Excecao(oList, Filtro, Nothing, Opcoes, MaxReg)
    End Sub

    ''' <summary>
    ''' Carrega uma lista a partir de um array contendo chaves primárias vindas de outra fonte com filtro de exceção
    ''' </summary>
    ''' <param name="oList">Objeto TrueList à ser carregado</param>
    ''' <param name="Filtro">Filtro a ser usado para a consulta dos Ids</param>
    ''' <param name="oExceptionList">Objeto TrueList de IDs de exceção. Itens que estão nesse objeto não serão carregados</param>
    ''' <param name="Opcoes">Parâmetro opcional de acordo com o BOOpcoes</param>
    ''' <param name="MaxReg">Máximo de registros a serem carregados na lista</param>
    Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroMaterialTipoComposicao, oExceptionList As Object, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0)
        EVTADOR.DBMaterialTipoComposicao.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, Opcoes, MaxReg)
    End Sub

    ''' <summary>
    ''' Carrega um array de objetos do banco de dados a partir das chaves
    ''' </summary>
    ''' <param name="Filtro">Define filtros para o select</param>
    ''' <param name="Opcoes">Parâmetro opcional de acordo com o BOOpcoes</param>
    ''' <param name="MaxReg">Máximo de registros a serem carregados no array</param>
    Public Shared Function CarregaArray(Filtro As FiltroMaterialTipoComposicao, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As BOMaterialTipoComposicao()
        Return DBMaterialTipoComposicao.CarregaArray(Filtro, Opcoes, MaxReg)
    End Function

    ''' <summary>
    ''' Retorna DataTable contendo as colunas ClassName,CodMtc,CodMt,CodMtp,CodUm,Quantidade,Tstamp
    ''' </summary>
    ''' <param name="Filtro">Define filtros para o select</param>
    ''' <param name="Opcoes">Parâmetro opcional de acordo com o BOOpcoes</param>
    ''' <param name="MaxReg">Máximo de registros a serem carregados no array</param>
    Public Shared Function CarregaDT(Filtro As FiltroMaterialTipoComposicao, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As DataTable
        Return DBMaterialTipoComposicao.CarregaDT(Filtro, Opcoes, MaxReg)
    End Function

    ''' <summary>
    ''' Insere ou atualiza os dados do objeto no banco de dados
    ''' Atribui novo valor chave no objeto caso o mesmo não existia no banco de dados (insert)
    ''' </summary>
    ''' <param name="Opcoes">Parâmetro opcional de acordo com o BOOpcoes</param>
    Public Sub Salva(Optional Opcoes As BOOpcoes = Nothing)
        ' All four fields are required. CodMtc is not required, because an insert assigns it.
        If Not _CodMt.HasValue Then Throw New ApplicationException("Material Tipo: Campo obrigatório não preenchido.")
        If Not _CodMtp.HasValue Then Throw New ApplicationException("Material Tipo Primário : Campo obrigatório não preenchido.")
        If Not _CodUm.HasValue Then Throw New ApplicationException("Unidade: Campo obrigatório não preenchido.")
        If Not _Quantidade.HasValue Then Throw New ApplicationException("Quantidade: Campo obrigatório não preenchido.")

        DBMaterialTipoComposicao.Salva(Me, Opcoes)
    End Sub

    ''' <summary>
    ''' Remove o registro do banco de dados
    ''' </summary>
    Public Sub Remove(Optional Opcoes As BOOpcoes = Nothing)
        ' Only a saved row, which has a CodMtc, can be removed.
        If Not CodMtc.HasValue Then Throw New ApplicationException("Este materialtipocomposicao ainda não foi salvo no banco de dados para poder ser removido.")
        DBMaterialTipoComposicao.Remove(Me, Opcoes)
    End Sub

#End Region

End Class
