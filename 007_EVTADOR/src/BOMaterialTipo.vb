''' <summary>
''' A material with its presentation, metric units and packaging. The key is CodMt. The related
''' presentation and units are held only as codes, and each is loaded the first time its reference
''' property is read.
''' </summary>
Public Class BOMaterialTipo
    Protected Friend _Clone As BOMaterialTipo

    Protected Friend _Ativo As Nullable(Of Boolean)
    Protected Friend _CodApresentacao As Nullable(Of Integer)
    Protected Friend _refCodApresentacao As BOApresentacao
    Protected Friend _CodMt As Nullable(Of Integer)
    Protected Friend _CodUm As Nullable(Of Integer)
    Protected Friend _refCodUm As BOUnidadeMetrica
    Protected Friend _CodUmPrescricao As Nullable(Of Integer)
    Protected Friend _refCodUmPrescricao As BOUnidadeMetrica
    Protected Friend _Codigo As String
    Protected Friend _Descricao As String
    Protected Friend _ExigeLote As Nullable(Of Boolean)
    Protected Friend _ExigeValidade As Nullable(Of Boolean)
    Protected Friend _Nome As String
    Protected Friend _Qtd As Nullable(Of Decimal)
    Protected Friend _Tipo As Nullable(Of Integer)
    Protected Friend _TipoConsumo As Nullable(Of Integer)
    Protected Friend _Tstamp As Nullable(Of Integer)
    Protected Friend _UsoAtendimento As Nullable(Of Boolean)
    Protected Friend _UsoPrescrito As Nullable(Of Boolean)
    Protected Friend _FatorPrescricaoApresentacao As Nullable(Of Decimal)
    Protected Friend _SemEtiqueta As Nullable(Of Boolean)

#Region "Propriedades do objeto"
    ''' <summary>
    ''' Identifica se o MaterialTipo está ativo e disponível para uso 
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
    ''' Identifica a Apresentação do MaterialTipo
    ''' </summary>
    Public Property CodApresentacao As Nullable(Of Integer)
        Get
            Return _CodApresentacao
        End Get
        Set(value As Nullable(Of Integer))
            _CodApresentacao = value
        End Set
    End Property

    ''' <summary>
    ''' Loaded on demand, always from the MAT database, whatever database the caller's own options
    ''' use. The cached object is reloaded when it is missing, when either code is empty, or when
    ''' its code differs from CodApresentacao. A change to CodApresentacao therefore shows on the
    ''' next read.
    ''' </summary>
    Public ReadOnly Property Apresentacao As BOApresentacao
        Get
            Dim carregar As Boolean = False

            If _refCodApresentacao Is Nothing Then
                _refCodApresentacao = New BOApresentacao()
                carregar = True
            End If

            If Not carregar And Not _CodApresentacao.HasValue Then
                carregar = True
            End If

            If Not carregar And Not _refCodApresentacao.CodApresentacao.HasValue Then
                carregar = True
            End If

            ' Both codes are known to have values at this point, so .Value cannot throw.
            If Not carregar Then
                If _refCodApresentacao.CodApresentacao.Value <> _CodApresentacao.Value Then
                    carregar = True
                End If
            End If

            If carregar Then
                ' With no code set, an empty object is returned and the database is not called.
                If Not _CodApresentacao.HasValue Then
                    _refCodApresentacao = New BOApresentacao()
                Else
                    ' The result of Carrega is not checked, so a code with no matching row still
                    ' returns the object as it stands.
                    _refCodApresentacao.Carrega(_CodApresentacao.Value, New BOOpcoes() With {.UseDB = eDatabases.MAT})
                End If
            End If

            Return _refCodApresentacao
        End Get
    End Property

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
    ''' Identifica a UnidadeMetrica do MaterialTipo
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
    ''' Same on-demand load as Apresentacao, keyed by CodUm, also from the MAT database.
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

    ''' <summary>
    ''' Identifica a UnidadeMetrica de Prescricao do MaterialTipo
    ''' </summary>
    Public Property CodUmPrescricao As Nullable(Of Integer)
        Get
            Return _CodUmPrescricao
        End Get
        Set(value As Nullable(Of Integer))
            _CodUmPrescricao = value
        End Set
    End Property

    ''' <summary>
    ''' Same on-demand load, keyed by CodUmPrescricao. It is cached apart from UnidadeMetrica, so
    ''' the two units can differ.
    ''' </summary>
    Public ReadOnly Property UnidadeMetricaPrescricao As BOUnidadeMetrica
        Get
            Dim carregar As Boolean = False

            If _refCodUmPrescricao Is Nothing Then
                _refCodUmPrescricao = New BOUnidadeMetrica()
                carregar = True
            End If

            If Not carregar And Not _CodUmPrescricao.HasValue Then
                carregar = True
            End If

            If Not carregar And Not _refCodUmPrescricao.CodUm.HasValue Then
                carregar = True
            End If

            If Not carregar Then
                If _refCodUmPrescricao.CodUm.Value <> _CodUmPrescricao.Value Then
                    carregar = True
                End If
            End If

            If carregar Then
                If Not _CodUmPrescricao.HasValue Then
                    _refCodUmPrescricao = New BOUnidadeMetrica()
                Else
                    _refCodUmPrescricao.Carrega(_CodUmPrescricao.Value, New BOOpcoes() With {.UseDB = eDatabases.MAT})
                End If
            End If

            Return _refCodUmPrescricao
        End Get
    End Property

    ''' <summary>
    ''' Codigo do material para consumo e prescrição
    ''' </summary>
    Public Property Codigo As String
        Get
            Return _Codigo
        End Get
        Set(value As String)
            ' Nothing cannot be assigned, because reading Length on it throws. The limit is
            ' inclusive: 30 characters pass and 31 raise ApplicationException.
            If value.Length > 30 Then
                Throw New ApplicationException(String.Format("Codigo só pode aceitar valores de até 30 caracteres. O valor '{0}' não é válido.", value))
            Else
                _Codigo = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Detalhamento do material
    ''' </summary>
    Public Property Descricao As String
        Get
            Return _Descricao
        End Get
        Set(value As String)
            ' Same rule with an inclusive limit of 250 characters.
            If value.Length > 250 Then
                Throw New ApplicationException(String.Format("Descricao só pode aceitar valores de até 250 caracteres. O valor '{0}' não é válido.", value))
            Else
                _Descricao = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' A utilização do material depende da informação do número do lote
    ''' </summary>
    Public Property ExigeLote As Nullable(Of Boolean)
        Get
            Return _ExigeLote
        End Get
        Set(value As Nullable(Of Boolean))
            _ExigeLote = value
        End Set
    End Property

    ''' <summary>
    ''' A utilização do material depende da informação da data de validade da embalagem
    ''' </summary>
    Public Property ExigeValidade As Nullable(Of Boolean)
        Get
            Return _ExigeValidade
        End Get
        Set(value As Nullable(Of Boolean))
            _ExigeValidade = value
        End Set
    End Property

    ''' <summary>
    ''' Nome genérico do material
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
    ''' Quantidade padrão de material utilizado em consumos e estoque. Ex: embalagem com 30 unidades
    ''' </summary>
    Public Property Qtd As Nullable(Of Decimal)
        Get
            Return _Qtd
        End Get
        Set(value As Nullable(Of Decimal))
            _Qtd = value
        End Set
    End Property

    ''' <summary>
    ''' Indica qual tipo de material está no grupo Tipo de Material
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
    ''' Indica qual tipo de Consumo está no apoio
    ''' </summary>
    Public Property TipoConsumo As Nullable(Of Integer)
        Get
            Return _TipoConsumo
        End Get
        Set(value As Nullable(Of Integer))
            _TipoConsumo = value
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

    ''' <summary>
    ''' Indica que o material está disponível para atendimento
    ''' </summary>
    Public Property UsoAtendimento As Nullable(Of Boolean)
        Get
            Return _UsoAtendimento
        End Get
        Set(value As Nullable(Of Boolean))
            _UsoAtendimento = value
        End Set
    End Property

    ''' <summary>
    ''' Indica que o material está disponível para prescrição
    ''' </summary>
    Public Property UsoPrescrito As Nullable(Of Boolean)
        Get
            Return _UsoPrescrito
        End Get
        Set(value As Nullable(Of Boolean))
            _UsoPrescrito = value
        End Set
    End Property

    ''' <summary>
    ''' Não apresentada para a ANS.
    ''' </summary>
    Public Property FatorPrescricaoApresentacao As Nullable(Of Decimal)
        Get
            Return _FatorPrescricaoApresentacao
        End Get
        Set(value As Nullable(Of Decimal))
            _FatorPrescricaoApresentacao = value
        End Set
    End Property

    ''' <summary>
    ''' Indica que o material não necessita de etiqueta na embalagem
    ''' </summary>
    Public Property SemEtiqueta As Nullable(Of Boolean)
        Get
            Return _SemEtiqueta
        End Get
        Set(value As Nullable(Of Boolean))
            _SemEtiqueta = value
        End Set
    End Property
#End Region 'propiedades

    ''' <summary>
    ''' Puts fields back to their empty state. Nullable values become Nothing, strings become
    ''' String.Empty, and the cached references and clone are cleared so they load again.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Ativo = Nothing
        _CodApresentacao = Nothing
        _refCodApresentacao = Nothing
        _CodMt = Nothing
        _CodUm = Nothing
        _refCodUm = Nothing
        _CodUmPrescricao = Nothing
        _refCodUmPrescricao = Nothing
        _Codigo = String.Empty
        _Descricao = String.Empty
        _ExigeLote = Nothing
        _ExigeValidade = Nothing
        _Nome = String.Empty
        _Qtd = Nothing
        _Tipo = Nothing
        _TipoConsumo = Nothing
        _Tstamp = Nothing
        _UsoAtendimento = Nothing
        _UsoPrescrito = Nothing
        _FatorPrescricaoApresentacao = Nothing
        _SemEtiqueta = Nothing

        _Clone = Nothing
    End Sub

#Region "Metodos gerador"
    ''' <summary>
    ''' Carrega um objeto do banco de dados a partir da sua chave primária
    ''' </summary>
    ''' <param name="CodMt">Identifica o tipo de material </param>
    ''' <param name="Opcoes">Parâmetro opcional de acordo com o BOOpcoes</param>
    ''' <returns>Retorna False se o Codigo não foi encontrado</returns>
    Public Function Carrega(CodMt As Integer, Optional Opcoes As BOOpcoes = Nothing) As Boolean
        ' Returns False when no row has this CodMt.
        Return DBMaterialTipo.Carrega(Me, CodMt, Opcoes)
    End Function

    ''' <summary>
    ''' Carrega um objeto do banco de dados a partir das chaves
    ''' </summary>
    ''' <param name="FiltroNome">Nome genérico do material</param>
    ''' <param name="CodApresentacao">Identifica a Apresentação do MaterialTipo</param>
    ''' <param name="CodUm">Identifica a UnidadeMetrica do MaterialTipo</param>
    ''' <param name="Qtd">Quantidade padrão de material utilizado em consumos e estoque. Ex: embalagem com 30 unidades</param>
    ''' <param name="Opcoes">Parâmetro opcional de acordo com o BOOpcoes</param>
    ''' <returns>Retorna False se o Codigo não foi encontrado</returns>
    Public Function CarregaAK1(FiltroNome As String, CodApresentacao As Nullable(Of Integer), CodUm As Nullable(Of Integer), Qtd As Nullable(Of Decimal), Optional Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBMaterialTipo.CarregaAK1(Me, FiltroNome, CodApresentacao, CodUm, Qtd, Opcoes)
    End Function

    ''' <summary>
    ''' Carrega uma lista a partir de um array contendo chaves primárias vindas de outra fonte
    ''' </summary>
    ''' <param name="oList">Objeto TrueList à ser carregado</param>
    ''' <param name="Filtro">Filtro a ser usado para a consulta dos Ids</param>
    ''' <param name="Opcoes">Parâmetro opcional de acordo com o BOOpcoes</param>
    ''' <param name="MaxReg">Máximo de registros a serem carregados na lista</param>
    Public Shared Sub CarregaListaAK1(oList As Object, Filtro As FiltroMaterialTipo, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0)
        ' Same as CarregaListaAK1Excecao with no exception list.
        EVTADOR.DBMaterialTipo.CarregaListaAK1Excecao(oList, Filtro, Nothing, Opcoes, MaxReg)
    End Sub

    ''' <summary>
    ''' Carrega uma lista a partir de um array contendo chaves primárias vindas de outra fonte com filtro de exceção
    ''' </summary>
    ''' <param name="oList">Objeto TrueList à ser carregado</param>
    ''' <param name="Filtro">Filtro a ser usado para a consulta dos Ids</param>
    ''' <param name="oExceptionList">Objeto TrueList de IDs de exceção. Itens que estão nesse objeto não serão carregados</param>
    ''' <param name="Opcoes">Parâmetro opcional de acordo com o BOOpcoes</param>
    ''' <param name="MaxReg">Máximo de registros a serem carregados na lista</param>
    Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroMaterialTipo, oExceptionList As Object, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0)
        EVTADOR.DBMaterialTipo.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, Opcoes, MaxReg)
    End Sub

    ''' <summary>
    ''' Carrega um array de objetos do banco de dados a partir das chaves
    ''' </summary>
    ''' <param name="Filtro">Define filtros para o select</param>
    ''' <param name="Opcoes">Parâmetro opcional de acordo com o BOOpcoes</param>
    ''' <param name="MaxReg">Máximo de registros a serem carregados no array</param>
    Public Shared Function CarregaArray(Filtro As FiltroMaterialTipo, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As BOMaterialTipo()
        Return DBMaterialTipo.CarregaArray(Filtro, Opcoes, MaxReg)
    End Function

    ''' <summary>
    ''' Retorna DataTable contendo as colunas ClassName,CodMt,Codigo,Descricao,Nome,Tstamp
    ''' </summary>
    ''' <param name="Filtro">Define filtros para o select</param>
    ''' <param name="Opcoes">Parâmetro opcional de acordo com o BOOpcoes</param>
    ''' <param name="MaxReg">Máximo de registros a serem carregados no array</param>
    Public Shared Function CarregaDT(Filtro As FiltroMaterialTipo, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As DataTable
        Return DBMaterialTipo.CarregaDT(Filtro, Opcoes, MaxReg)
    End Function

    ''' <summary>
    ''' Insere ou atualiza os dados do objeto no banco de dados
    ''' Atribui novo valor chave no objeto caso o mesmo não existia no banco de dados (insert)
    ''' </summary>
    ''' <param name="Opcoes">Parâmetro opcional de acordo com o BOOpcoes</param>
    Public Sub Salva(Optional Opcoes As BOOpcoes = Nothing)
        ' In Visual Basic a Nothing string equals String.Empty, so a Nome that was never set also
        ' fails this check.
        If _Nome = String.Empty Then Throw New ApplicationException("Nome: Campo obrigatório não preenchido.")
        If Not _Tipo.HasValue Then Throw New ApplicationException("Tipo de material: Campo obrigatório não preenchido.")
        ' Defaults are written into this object, not only into the saved row. After Salva, an
        ' unset CodUm or CodUmPrescricao reads -1, and an unset Qtd or FatorPrescricaoApresentacao
        ' reads 1.
        If Not _CodUm.HasValue Then _CodUm = BOUnidadeMetrica.eUnidadesMetricas.Unidade
        If Not _CodUmPrescricao.HasValue Then _CodUmPrescricao = BOUnidadeMetrica.eUnidadesMetricas.Unidade
        If Not _Qtd.HasValue Then _Qtd = 1
        If Not _FatorPrescricaoApresentacao.HasValue Then _FatorPrescricaoApresentacao = 1

        DBMaterialTipo.Salva(Me, Opcoes)
    End Sub

    ''' <summary>
    ''' Remove o registro do banco de dados
    ''' </summary>
    Public Sub Remove(Optional Opcoes As BOOpcoes = Nothing)
        ' Usage is checked before the key. MaterialEmUso returns False when there is no key, so an
        ' unsaved object still reaches the next line and gets the not-saved message.
        If MaterialEmUso(Opcoes) Then Throw New ApplicationException("Este material não pode ser removido pois já faz parte de um procedimento, prescrição ou consumo.")
        If Not CodMt.HasValue Then Throw New ApplicationException("Este materialtipo ainda não foi salvo no banco de dados para poder ser removido.")
        DBMaterialTipo.Remove(Me, Opcoes)
    End Sub

    ''' <summary>
    ''' True when this CodMt appears in a prescription protocol, a prescription or a consumption.
    ''' The checks run in that order and stop at the first match. An object without CodMt gives
    ''' False and makes no query.
    ''' </summary>
    Public Function MaterialEmUso(opcoes As BOOpcoes) As Boolean
        If Me.CodMt.HasValue Then
            Return BOProtocoloPrescricao.Existe(New FiltroProtocoloPrescricao() With {.CodMt = Me.CodMt}, opcoes) _
                OrElse BOPrescricao.Existe(New FiltroPrescricao() With {.CodMt = Me.CodMt}, opcoes) _
                OrElse BOMaterialConsumo.Existe(New FiltroMaterialConsumo() With {.CodMt = Me.CodMt}, opcoes)
        Else
            Return False
        End If
    End Function
#End Region

End Class
