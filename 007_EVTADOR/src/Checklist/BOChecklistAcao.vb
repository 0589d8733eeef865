Imports TeldeRex

Namespace Checklist
    ''' <summary>
    ''' One action recorded against a checklist reply, mapped to CHECKLIST_ACOES. The referenced
    ''' user and reply are loaded on first read and cached in the _ref fields.
    ''' </summary>
    Public Class BOChecklistAcao

#Region "Atributos"

        'Variáveis Internas
        'Property This.CodChecklistAcao  Column: CODCHECKLIST_ACAO 
        Protected Friend _CodChecklistAcao As Nullable(Of Integer)
        'Property This.CodUsuario  Column: COD_USUARIO 
        Protected Friend _CodUsuario As Nullable(Of Integer)
        Protected Friend _refCodUsuario As BOUsuario 'MISC:O _ é devido a problema de Case Insensitive [BOUsuario]()
        'Property This.CodChecklistResposta  Column: CODCHECKLIST_RESPOSTA 
        Protected Friend _CodChecklistResposta As Nullable(Of Integer)
        Protected Friend _refCodChecklistResposta As BOChecklistResposta 'MISC:O _ é devido a problema de Case Insensitive [BOChecklistResposta]()
        'Property This.Datahora  Column: DATAHORA 
        Protected Friend _Datahora As Nullable(Of DateTime)
        'Property This.TipoAcao  Column: TIPO_ACAO 
        Protected Friend _TipoAcao As Nullable(Of Integer)
        'Property This.Tstamp  Column: TSTAMP 
        Protected Friend _Tstamp As Nullable(Of Integer)

#End Region

#Region "Propriedades"

        '<summary>
        ' Coluna: CODCHECKLIST_ACAO    
        '</summary>        
        Public Property CodChecklistAcao() As Nullable(Of Integer)
            Get
                Return Me._CodChecklistAcao
            End Get
            Set(ByVal value As Nullable(Of Integer))
                Me._CodChecklistAcao = value
            End Set
        End Property

        '<summary>
        ' Coluna: CODCHECKLIST_RESPOSTA    
        '</summary>        
        Public Property CodChecklistResposta() As Nullable(Of Integer)
            Get
                Return Me._CodChecklistResposta
            End Get
            Set(ByVal value As Nullable(Of Integer))
                Me._CodChecklistResposta = value
            End Set
        End Property


        '<summary>
        ' Coluna: CODCHECKLIST_RESPOSTA    
        '</summary>        
        Public ReadOnly Property ChecklistResposta() As BOChecklistResposta
            Get
                ' The cached reply is reloaded when nothing is cached, when either code is empty,
                ' or when the cached code differs from CodChecklistResposta. Setting
                ' CodChecklistResposta needs no cache reset, because the next read re-syncs.
                Dim criarNovo As Boolean = False
                If Me._refCodChecklistResposta Is Nothing Then
                    Me._refCodChecklistResposta = New BOChecklistResposta
                    criarNovo = True
                End If
                ' Each test runs only while criarNovo is still False. That is why the later .Value
                ' reads cannot throw.
                If criarNovo = False And Not Me._CodChecklistResposta.HasValue Then
                    criarNovo = True
                End If
                If criarNovo = False And Not Me._refCodChecklistResposta.CodChecklistResposta.HasValue Then
                    criarNovo = True
                End If

                If criarNovo = False Then
                    If Me._refCodChecklistResposta.CodChecklistResposta.Value <> Me._CodChecklistResposta.Value Then
                        criarNovo = True
                    End If
                End If
                ' With no code, a new blank object is returned, never Nothing. With a code, the
                ' data is loaded into the same cached instance, so a caller still holding the
                ' earlier object sees it replaced. The result of Carrega is ignored.
                If criarNovo Then
                    If Not Me._CodChecklistResposta.HasValue Then
                        Me._refCodChecklistResposta = New BOChecklistResposta
                    Else
                        Me._refCodChecklistResposta.Carrega(Me._CodChecklistResposta.Value)
                    End If
                End If
                Return Me._refCodChecklistResposta
            End Get
        End Property

        '<summary>
        ' Coluna: COD_USUARIO    
        '</summary>        
        Public Property CodUsuario() As Nullable(Of Integer)
            Get
                Return Me._CodUsuario
            End Get
            Set(ByVal value As Nullable(Of Integer))
                Me._CodUsuario = value
            End Set
        End Property


        '<summary>
        ' Coluna: COD_USUARIO    
        '</summary>        
        Public ReadOnly Property Usuario() As BOUsuario
            Get
                ' Same rule as ChecklistResposta. A change of CodUsuario is picked up on the next
                ' read, and an empty CodUsuario yields a blank BOUsuario.
                Dim criarNovo As Boolean = False
                If Me._refCodUsuario Is Nothing Then
                    Me._refCodUsuario = New BOUsuario
                    criarNovo = True
                End If
                If criarNovo = False And Not Me._CodUsuario.HasValue Then
                    criarNovo = True
                End If
                If criarNovo = False And Not Me._refCodUsuario.CodUsuario.HasValue Then
                    criarNovo = True
                End If

                If criarNovo = False Then
                    If Me._refCodUsuario.CodUsuario.Value <> Me._CodUsuario.Value Then
                        criarNovo = True
                    End If
                End If
                If criarNovo Then
                    If Not Me._CodUsuario.HasValue Then
                        Me._refCodUsuario = New BOUsuario
                    Else
                        Me._refCodUsuario.Carrega(Me._CodUsuario.Value)
                    End If
                End If
                Return Me._refCodUsuario
            End Get
        End Property

        '<summary>
        ' Coluna: DATAHORA    
        '</summary>        
        Public Property Datahora() As Nullable(Of DateTime)
            Get
                Return Me._Datahora
            End Get
            Set(ByVal value As Nullable(Of DateTime))
                Me._Datahora = value
            End Set
        End Property

        '<summary>
        ' Coluna: TIPO_ACAO    
        '</summary>        
        Public Property TipoAcao() As Nullable(Of Integer)
            Get
                Return Me._TipoAcao
            End Get
            Set(ByVal value As Nullable(Of Integer))
                Me._TipoAcao = value
            End Set
        End Property

        '<summary>
        ' Coluna: TSTAMP    
        '</summary>        
        Public Property Tstamp() As Nullable(Of Integer)
            Get
                Return Me._Tstamp
            End Get
            Set(ByVal value As Nullable(Of Integer))
                Me._Tstamp = value
            End Set
        End Property


#End Region

#Region "Métodos"

        ''' <summary>
        ''' The references are cleared along with the codes. Otherwise the next getter call could
        ''' return an object left over from the earlier record.
        ''' </summary>
        Protected Sub ZeraObjeto()
            Me.CodChecklistAcao = Nothing
            Me.CodChecklistResposta = Nothing
            Me.CodUsuario = Nothing
            Me.Datahora = Nothing
            Me.TipoAcao = Nothing

            Me._refCodUsuario = Nothing
            Me._refCodChecklistResposta = Nothing

            Me.Tstamp = Nothing
        End Sub


        '<summary>
        '  Carrega uma instância de BOChecklistAcao com os dados do registro
        '     da tabela CHECKLIST_ACOES com base na chave primária
        '     CODCHECKLIST_ACAO.
        '     Se registro existir, retorna True, caso contrário False.
        '     Equivalente a:
        '     SELECT * FROM CHECKLIST_ACOES WHERE (CODCHECKLIST_ACAO = @CodChecklistAcao) 
        '</summary>        
        Public Function Carrega(ByVal CodChecklistAcao As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
            Return DBChecklistAcao.Carrega(Me, CodChecklistAcao, Trans)
        End Function

        '<summary>
        '  Carrega uma instância de BOChecklistAcao com os dados do registro
        '     da tabela CHECKLIST_ACOES com base na chave alternativa
        '     AK1. Se registro existir, retorna True, caso
        '     contrário False.
        '     Equivalente a:
        '     SELECT * FROM CHECKLIST_ACOES WHERE (CODCHECKLIST_RESPOSTA = @CodChecklistResposta) And
        '     (TIPO_ACAO = @TipoAcao) And
        '     (COD_USUARIO = @CodUsuario) And
        '     (DATAHORA = @Datahora) 
        '</summary>        
        Public Function CarregaAK1(ByVal CodChecklistResposta As Integer, ByVal TipoAcao As Integer, ByVal CodUsuario As Integer, ByVal Datahora As DateTime, Optional ByVal Trans As Object = Nothing) As Boolean
            ' Datahora is compared by equality, so a value with a different time part does not
            ' match.
            Return CType(DBChecklistAcao.CarregaAK1(Me, CodChecklistResposta, TipoAcao, CodUsuario, Datahora, Trans), Boolean)
        End Function

        '<summary>
        '  Carrega uma lista de BOChecklistAcao com
        '     os dados oriundos do critério passado por parâmetro.
        '     Equivalente a:
        '     SELECT TOP X ... FROM CHECKLIST_ACOES WHERE {ConstrutorCriterio} ORDER BY {Ordem}
        '</summary>        
        Public Shared Sub CarregaListaAK1(oList As Object, ByVal Filtro As FiltroChecklistAcao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
            ' This runs the same query as CarregaListaAK1Excecao, with no exception list.
            DBChecklistAcao.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
        End Sub

        '<summary>
        '  Carrega uma lista de BOChecklistAcao com os dados oriundos do critério passado por parâmetro,
        '     ignorando os registros especificados por oExceptionList.
        '     Equivalente a:
        '     SELECT TOP X ... FROM CHECKLIST_ACOES WHERE {ConstrutorCriterio} ORDER BY {Ordem}
        '</summary>        
        Public Shared Sub CarregaListaAK1Excecao(oList As Object, ByVal Filtro As FiltroChecklistAcao, oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
            DBChecklistAcao.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
        End Sub

        '<summary>
        '     Carrega um array de BOChecklistAcao com os dados oriundos do critério passado por parâmetro.
        '     Equivalente a:
        '     SELECT TOP X ... FROM CHECKLIST_ACOES WHERE {ConstrutorCriterio} ORDER BY {Ordem}
        '</summary>        
        Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistAcao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOChecklistAcao()
            Return DBChecklistAcao.CarregaArray(Filtro, nMaxReg, Trans)
        End Function

        '<summary>
        '  Tenta salvar os dados de uma instância de BOChecklistAcao.
        '     Caso CodChecklistAcao esteja preenchido, então a tenta alterar.
        '     Caso contrário tenta inserir e ao fim da inserção, retorna o código gerado para 
        '     CodChecklistAcao.
        '</summary>
        Public Sub Salva(Optional ByVal Trans As Object = Nothing)
            ' The checks run in this order, and the first missing field throws before any database
            ' call. The message names the field through its ML text. CodChecklistAcao and Tstamp
            ' are not required here.
            If Not Me._CodChecklistResposta.HasValue Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistAcoesColCodChecklistResposta")))
            If Not Me._CodUsuario.HasValue Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistAcoesColCodUsuario")))
            If Not Me._Datahora.HasValue Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistAcoesColDatahora")))
            If Not Me._TipoAcao.HasValue Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistAcoesColTipoAcao")))
            DBChecklistAcao.Salva(Me, Trans)
        End Sub

        '<summary>
        ' Remove o registro std da tabela CHECKLIST_ACOES através da chave primária.
        '     Equivalente a:
        '     DELETE FROM CHECKLIST_ACOES WHERE (CODCHECKLIST_ACAO = @CodChecklistAcao) 
        '</summary>
        Public Sub Remove(Optional ByVal Trans As Object = Nothing)
            ' Both the key and Tstamp must be set. A new instance throws, and so does one with
            ' only the key filled.
            If Not Me._CodChecklistAcao.HasValue Then Throw New ApplicationException(String.Format("Este {0} ainda não foi salvo no banco de dados para poder ser removido.", ML.Valor("TabCHECKLIST_ARQUIVOSSingular")))
            If Not Me._Tstamp.HasValue Then Throw New ApplicationException(String.Format("Este {0} ainda não foi salvo no banco de dados para poder ser removido.", ML.Valor("TabCHECKLIST_ARQUIVOSSingular")))
            DBChecklistAcao.Remove(Me, Trans)
        End Sub

#End Region

#Region "Cliente"

        ''' <summary>
        ''' The action is stamped with BOMisc.DataHoraAtual and saved at once, with no transaction
        ''' passed to Salva. All four fields that Salva requires are set here, so its checks pass,
        ''' but database errors still reach the caller.
        ''' </summary>
        Public Shared Function RegistraAcao(ByVal CodChecklistResposta As Integer, ByVal CodUsuario As Integer, ByVal tipo As eChecklistTipoAcao) As BOChecklistAcao
            Dim acao As New BOChecklistAcao
            acao.CodChecklistResposta = CodChecklistResposta
            acao.CodUsuario = CodUsuario
            acao.Datahora = BOMisc.DataHoraAtual()
            ' The enum is stored as its Integer value.
            acao.TipoAcao = tipo
            acao.Salva()

            Return acao
        End Function

#End Region

    End Class

End Namespace
