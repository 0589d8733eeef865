''' <summary>
''' An active ingredient. CodPadrao points to another record of this same class, the one used for
''' automatic filling in admissions.
''' </summary>
Public Class BOMaterialTipoPrimario
    Protected Friend _Clone As BOMaterialTipoPrimario

    Protected Friend _Ativo As Nullable(Of Boolean)
    Protected Friend _CodMtp As Nullable(Of Integer)
    Protected Friend _CodPadrao As Nullable(Of Integer)
    Protected Friend _refCodPadrao As BOMaterialTipoPrimario
    Protected Friend _Dcb As String
    Protected Friend _Descricao As String
    Protected Friend _Nome As String
    Protected Friend _Tipo As Nullable(Of Integer)
    Protected Friend _Tstamp As Nullable(Of Integer)

#Region "Propriedades do objeto"
    ''' <summary>
    ''' Identifica se o MaterialTipoPrimario esta ativo para uso 
    ''' </summary>
    Public Property Ativo As Nullable(Of Boolean)
        Get
            Return _Ativo
        End Get
        Set(value As Nullable(Of Boolean))
            _Ativo = value
        End Set
    End Property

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
    ''' Identifica o MaterialTipoPrimario que será utilizando no preenchimento automático em internação 
    ''' </summary>
    Public Property CodPadrao As Nullable(Of Integer)
        Get
            Return _CodPadrao
        End Get
        Set(value As Nullable(Of Integer))
            _CodPadrao = value
        End Set
    End Property

    ''' <summary>
    ''' Loaded on demand, always from the MAT database, keyed by CodPadrao, and the result is
    ''' another BOMaterialTipoPrimario. With no CodPadrao, an empty object is returned without a
    ''' database call. The result of Carrega is not checked.
    ''' </summary>
    Public ReadOnly Property MaterialTipoPrimario As BOMaterialTipoPrimario
        Get
            Dim carregar As Boolean = False

            If _refCodPadrao Is Nothing Then
                _refCodPadrao = New BOMaterialTipoPrimario()
                carregar = True
            End If

            If Not carregar And Not _CodPadrao.HasValue Then
                carregar = True
            End If

            If Not carregar And Not _refCodPadrao.CodMtp.HasValue Then
                carregar = True
            End If

            If Not carregar Then
                If _refCodPadrao.CodMtp.Value <> _CodPadrao.Value Then
                    carregar = True
                End If
            End If

            If carregar Then
                ' With no CodPadrao, the cached record is replaced by an empty one.
                If Not _CodPadrao.HasValue Then
                    _refCodPadrao = New BOMaterialTipoPrimario()
                Else
                    _refCodPadrao.Carrega(_CodPadrao.Value, New BOOpcoes() With {.UseDB = eDatabases.MAT})
                End If
            End If

            Return _refCodPadrao
        End Get
    End Property


    ''' <summary>
    ''' Nome científico
    ''' </summary>
    Public Property Dcb As String
        Get
            Return _Dcb
        End Get
        Set(value As String)
            ' Nothing cannot be assigned, because reading Length on it throws. The limit is
            ' inclusive: 10 characters pass and 11 raise ApplicationException.
            If value.Length > 10 Then
                Throw New ApplicationException(String.Format("Dcb só pode aceitar valores de até 10 caracteres. O valor '{0}' não é válido.", value))
            Else
                _Dcb = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Detalhamento do tipo de material
    ''' </summary>
    Public Property Descricao As String
        Get
            Return _Descricao
        End Get
        Set(value As String)
            ' Same rule with an inclusive limit of 100 characters.
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format("Descrição só pode aceitar valores de até 100 caracteres. O valor '{0}' não é válido.", value))
            Else
                _Descricao = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nome do tipo de Material Genérico.
    ''' </summary>
    Public Property Nome As String
        Get
            Return _Nome
        End Get
        Set(value As String)
            ' Same rule with an inclusive limit of 100 characters.
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format("Nome só pode aceitar valores de até 100 caracteres. O valor '{0}' não é válido.", value))
            Else
                _Nome = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Indica qual o principio ativo
    ''' </summary>
    Public Property Tipo As Nullable(Of Integer)
        Get
            Return _Tipo
        End Get
        Set(value As Nullable(Of Integer))
            _Tipo = value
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
    ''' Puts fields back to their empty state. Strings become String.Empty, and the cached reference
    ''' and clone are cleared.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Ativo = Nothing
        _CodMtp = Nothing
        _CodPadrao = Nothing
        _refCodPadrao = Nothing
        _Dcb = String.Empty
        _Descricao = String.Empty
        _Nome = String.Empty
        _Tipo = Nothing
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
        ' Returns False when no row has this CodMtp.
        Return DBMaterialTipoPrimario.Carrega(Me, CodMtp, Opcoes)
    End Function

    ''' <summary>
    ''' Carrega um objeto do banco de dados a partir das chaves
    ''' </summary>
    ''' <param name="FiltroNome">Nome do tipo de Material Genérico.</param>
    ''' <param name="Opcoes">Parâmetro opcional de acordo com o BOOpcoes</param>
    ''' <returns>Retorna False se o Codigo não foi encontrado</returns>
    Public Function CarregaAK1(FiltroNome As String, Optional Opcoes As BOOpcoes = Nothing) As Boolean
        ' Looks up by name. Returns False when no row matches.
        Return DBMaterialTipoPrimario.CarregaAK1(Me, FiltroNome, Opcoes)
    End Function

    ''' <summary>
    ''' Carrega uma lista a partir de um array contendo chaves primárias vindas de outra fonte
    ''' </summary>
    ''' <param name="oList">Objeto TrueList à ser carregado</param>
    ''' <param name="Filtro">Filtro a ser usado para a consulta dos Ids</param>
    ''' <param name="Opcoes">Parâmetro opcional de acordo com o BOOpcoes</param>
    ''' <param name="MaxReg">Máximo de registros a serem carregados na lista</param>
    Public Shared Sub CarregaListaAK1(oList As Object, Filtro As FiltroMaterialTipoPrimario, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0)
        ' Same as CarregaListaAK1Excecao with no exception list.
        EVTADOR.DBMaterialTipoPrimario.CarregaListaAK1Excecao(oList, Filtro, Nothing, Opcoes, MaxReg)
    End Sub

    ''' <summary>
    ''' Carrega uma lista a partir de um array contendo chaves primárias vindas de outra fonte com filtro de exceção
    ''' </summary>
    ''' <param name="oList">Objeto TrueList à ser carregado</param>
    ''' <param name="Filtro">Filtro a ser usado para a consulta dos Ids</param>
    ''' <param name="oExceptionList">Objeto TrueList de IDs de exceção. Itens que estão nesse objeto não serão carregados</param>
    ''' <param name="Opcoes">Parâmetro opcional de acordo com o BOOpcoes</param>
    ''' <param name="MaxReg">Máximo de registros a serem carregados na lista</param>
    Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroMaterialTipoPrimario, oExceptionList As Object, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0)
        EVTADOR.DBMaterialTipoPrimario.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, Opcoes, MaxReg)
    End Sub

    ''' <summary>
    ''' Carrega um array de objetos do banco de dados a partir das chaves
    ''' </summary>
    ''' <param name="Filtro">Define filtros para o select</param>
    ''' <param name="Opcoes">Parâmetro opcional de acordo com o BOOpcoes</param>
    ''' <param name="MaxReg">Máximo de registros a serem carregados no array</param>
    Public Shared Function CarregaArray(Filtro As FiltroMaterialTipoPrimario, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As BOMaterialTipoPrimario()
        Return DBMaterialTipoPrimario.CarregaArray(Filtro, Opcoes, MaxReg)
    End Function

    ''' <summary>
    ''' Retorna DataTable contendo as colunas ClassName,CodMtp,CodPadrao,Dcb,Descricao,Nome,Tipo,Tstamp
    ''' </summary>
    ''' <param name="Filtro">Define filtros para o select</param>
    ''' <param name="Opcoes">Parâmetro opcional de acordo com o BOOpcoes</param>
    ''' <param name="MaxReg">Máximo de registros a serem carregados no array</param>
    Public Shared Function CarregaDT(Filtro As FiltroMaterialTipoPrimario, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As DataTable
        Return DBMaterialTipoPrimario.CarregaDT(Filtro, Opcoes, MaxReg)
    End Function

    ''' <summary>
    ''' Insere ou atualiza os dados do objeto no banco de dados
    ''' Atribui novo valor chave no objeto caso o mesmo não existia no banco de dados (insert)
    ''' </summary>
    ''' <param name="Opcoes">Parâmetro opcional de acordo com o BOOpcoes</param>
    Public Sub Salva(Optional Opcoes As BOOpcoes = Nothing)
        ' Ativo, Nome and Tipo are required, and no defaults are filled in, unlike
        ' BOMaterialTipo.Salva. A Nothing Nome equals String.Empty, so it also fails.
        If Not _Ativo.HasValue Then Throw New ApplicationException("Ativo: Campo obrigatório não preenchido.")
        If _Nome = String.Empty Then Throw New ApplicationException("Nome: Campo obrigatório não preenchido.")
        If Not _Tipo.HasValue Then Throw New ApplicationException("Tipo: Campo obrigatório não preenchido.")

        DBMaterialTipoPrimario.Salva(Me, Opcoes)
    End Sub

    ''' <summary>
    ''' Remove o registro do banco de dados
    ''' </summary>
    Public Sub Remove(Optional Opcoes As BOOpcoes = Nothing)
        ' Only a saved record, which has a CodMtp, can be removed.
        If Not CodMtp.HasValue Then Throw New ApplicationException("Este materialtipoprimario ainda não foi salvo no banco de dados para poder ser removido.")
        DBMaterialTipoPrimario.Remove(Me, Opcoes)
    End Sub

#End Region

    ''' <summary>
    ''' Carrega uma lista de MaterialTipoPrimario a partir do CodPadrao
    ''' </summary>
    ''' <param name="oList">Objeto TrueList à ser carregado</param>
    ''' <param name="CodPadrao">Chave estrangeira de entrada</param>
    ''' <param name="Opcoes">Parâmetro opcional de acordo com o BOOpcoes</param>
    ''' <param name="MaxReg">Máximo de registros a serem carregados na lista</param>
    Public Shared Sub CarregaFilhos(oList As Object, CodPadrao As Integer?, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0)
        ' Fills oList with the records whose CodPadrao is the given code.
        DBMaterialTipoPrimario.CarregaFilhos(oList, CodPadrao, Opcoes, MaxReg)
    End Sub
End Class
