Imports TeldeRex

Namespace Checklist
    ''' <summary>
    ''' One checklist inspection, mapped to CHECKLIST_AVALIACOES. Team, vehicle, user and checklist
    ''' type are each kept as a code plus a cached object. The object is loaded from the code on
    ''' first read and reloaded whenever the two disagree.
    ''' </summary>
    Public Class BOChecklistAvaliacao

#Region "Atributos"

        'Variáveis Internas
        'Property This.CodChecklistAvaliacao  Column: CODCHECKLIST_AVALIACAO 
        Protected Friend _CodChecklistAvaliacao As Nullable(Of Integer)
        'Property This.CodChecklistTipo  Column: CODCHECKLIST_TIPO 
        Protected Friend _CodChecklistTipo As Nullable(Of Integer)
        'Property This.CodEquipe  Column: COD_EQUIPE 
        Protected Friend _CodEquipe As Nullable(Of Integer)
        'Property This.CodVeiculo  Column: COD_VEICULO 
        Protected Friend _CodVeiculo As Nullable(Of Integer)
        'Property This.CodUsuario  Column: COD_USUARIO 
        Protected Friend _CodUsuario As Nullable(Of Integer)
        'Property This.CodEquipe  Column: COD_EQUIPE 
        Protected Friend _refCodEquipe As BOEquipe 'MISC:O _ é devido a problema de Case Insensitive [BOEquipe]()
        'Property This.CodVeiculo  Column: COD_VEICULO 
        Protected Friend _refCodVeiculo As BOVeiculo 'MISC:O _ é devido a problema de Case Insensitive [BOVeiculo]()
        'Property This.CodUsuario  Column: COD_USUARIO 
        Protected Friend _refCodUsuario As BOUsuario 'MISC:O _ é devido a problema de Case Insensitive [BOUsuario]()
        'Property This.CodChecklistTipo  Column: CODCHECKLIST_TIPO 
        Protected Friend _refCodChecklistTipo As BOChecklistTipo 'MISC:O _ é devido a problema de Case Insensitive [BOChecklistTipo]()
        'Property This.Datahora  Column: DATAHORA 
        Protected Friend _Datahora As Nullable(Of DateTime)
        'Property This.SemPendencias  Column: SEM_PENDENCIAS 
        Protected Friend _SemPendencias As Nullable(Of Boolean)
        'Property This.Tstamp  Column: TSTAMP 
        Protected Friend _Tstamp As Nullable(Of Integer)

#End Region

#Region "Propriedades"

        '<summary>
        ' Coluna: CODCHECKLIST_AVALIACAO    
        '</summary>        
        Public Property CodChecklistAvaliacao() As Nullable(Of Integer)
            Get
                Return Me._CodChecklistAvaliacao
            End Get
            Set(ByVal value As Nullable(Of Integer))
                Me._CodChecklistAvaliacao = value
            End Set
        End Property

        '<summary>
        ' Coluna: CODCHECKLIST_TIPO    
        '</summary>        
        Public Property CodChecklistTipo() As Nullable(Of Integer)
            Get
                Return Me._CodChecklistTipo
            End Get
            Set(ByVal value As Nullable(Of Integer))
                Me._CodChecklistTipo = value
            End Set
        End Property

        '<summary>
        ' Coluna: COD_EQUIPE    
        '</summary>        
        Public Property CodEquipe() As Nullable(Of Integer)
            Get
                Return Me._CodEquipe
            End Get
            Set(ByVal value As Nullable(Of Integer))
                Me._CodEquipe = value
            End Set
        End Property


        '<summary>
        ' Coluna: COD_EQUIPE    
        '</summary>        
        Public ReadOnly Property Equipe() As BOEquipe
            Get
                ' The cache is rebuilt when nothing is cached, when CodEquipe is empty, when the
                ' cached team has no code, or when the two codes differ. Plain And evaluates both
                ' sides, but each test only matters while criarNovo is still False.
                Dim criarNovo As Boolean = False
                If Me._refCodEquipe Is Nothing Then
                    Me._refCodEquipe = New BOEquipe
                    criarNovo = True
                End If
                If criarNovo = False And Not Me._CodEquipe.HasValue Then
                    criarNovo = True
                End If
                If criarNovo = False And Not Me._refCodEquipe.CodEquipe.HasValue Then
                    criarNovo = True
                End If

                If criarNovo = False Then
                    ' Both codes are known to have values here, so .Value cannot throw.
                    If Me._refCodEquipe.CodEquipe.Value <> Me._CodEquipe.Value Then
                        criarNovo = True
                    End If
                End If
                ' An empty CodEquipe gives a new blank BOEquipe rather than Nothing. Callers must
                ' check CodEquipe, not the object, to see that no team is set.
                If criarNovo Then
                    If Not Me._CodEquipe.HasValue Then
                        Me._refCodEquipe = New BOEquipe
                    Else
                        ' The load reuses the cached instance, so a team object taken earlier
                        ' changes under its holder. The result of Carrega is not checked, so a
                        ' code with no row still returns the object.
                        Me._refCodEquipe.Carrega(Me._CodEquipe.Value)
                    End If
                End If
                Return Me._refCodEquipe
            End Get
        End Property

        '<summary>
        ' Coluna: COD_VEICULO    
        '</summary>        
        Public Property CodVeiculo() As Nullable(Of Integer)
            Get
                Return Me._CodVeiculo
            End Get
            Set(ByVal value As Nullable(Of Integer))
                Me._CodVeiculo = value
            End Set
        End Property


        '<summary>
        ' Coluna: COD_VEICULO    
        '</summary>        
        Public ReadOnly Property Veiculo() As BOVeiculo
            Get
                ' Same reload rule as Equipe, keyed on CodVeiculo. Changing CodVeiculo needs no
                ' cache reset.
                Dim criarNovo As Boolean = False
                If Me._refCodVeiculo Is Nothing Then
                    Me._refCodVeiculo = New BOVeiculo
                    criarNovo = True
                End If
                If criarNovo = False And Not Me._CodVeiculo.HasValue Then
                    criarNovo = True
                End If
                If criarNovo = False And Not Me._refCodVeiculo.CodVeiculo.HasValue Then
                    criarNovo = True
                End If

                If criarNovo = False Then
                    If Me._refCodVeiculo.CodVeiculo.Value <> Me._CodVeiculo.Value Then
                        criarNovo = True
                    End If
                End If
                If criarNovo Then
                    If Not Me._CodVeiculo.HasValue Then
                        Me._refCodVeiculo = New BOVeiculo
                    Else
                        ' The vehicle is loaded into the existing cached instance, not a new one.
                        Me._refCodVeiculo.Carrega(Me._CodVeiculo.Value)
                    End If
                End If
                Return Me._refCodVeiculo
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
                ' Same reload rule, keyed on CodUsuario. An empty CodUsuario yields a blank
                ' BOUsuario.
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
        ' Coluna: CODCHECKLIST_TIPO    
        '</summary>        
        Public ReadOnly Property ChecklistTipo() As BOChecklistTipo
            Get
                ' Same reload rule, keyed on CodChecklistTipo. Each read with a code that differs
                ' from the cached one causes a load.
                Dim criarNovo As Boolean = False
                If Me._refCodChecklistTipo Is Nothing Then
                    Me._refCodChecklistTipo = New BOChecklistTipo
                    criarNovo = True
                End If
                If criarNovo = False And Not Me._CodChecklistTipo.HasValue Then
                    criarNovo = True
                End If
                If criarNovo = False And Not Me._refCodChecklistTipo.CodChecklistTipo.HasValue Then
                    criarNovo = True
                End If

                If criarNovo = False Then
                    If Me._refCodChecklistTipo.CodChecklistTipo.Value <> Me._CodChecklistTipo.Value Then
                        criarNovo = True
                    End If
                End If
                If criarNovo Then
                    If Not Me._CodChecklistTipo.HasValue Then
                        Me._refCodChecklistTipo = New BOChecklistTipo
                    Else
                        Me._refCodChecklistTipo.Carrega(Me._CodChecklistTipo.Value)
                    End If
                End If
                Return Me._refCodChecklistTipo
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
        ' Coluna: SEM_PENDENCIAS    
        '</summary>        
        Public Property SemPendencias() As Nullable(Of Boolean)
            Get
                Return Me._SemPendencias
            End Get
            Set(ByVal value As Nullable(Of Boolean))
                Me._SemPendencias = value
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
        ''' All four references are cleared along with their codes. Otherwise a getter could return
        ''' an object from the previous record before its code is set again.
        ''' </summary>
        Protected Sub ZeraObjeto()
            Me.CodEquipe = Nothing
            Me.CodUsuario = Nothing
            Me.CodVeiculo = Nothing
            Me.CodChecklistAvaliacao = Nothing
            Me.CodChecklistTipo = Nothing

            Me._refCodEquipe = Nothing

            Me._refCodUsuario = Nothing

            Me._refCodVeiculo = Nothing

            Me._refCodChecklistTipo = Nothing

            Me.Datahora = Nothing
            Me.SemPendencias = Nothing

            Me.Tstamp = Nothing
        End Sub


        '<summary>
        '  Carrega uma instância de BOChecklistAvaliacao com os dados do registro
        '     da tabela CHECKLIST_AVALIACOES com base na chave primária
        '     CODCHECKLIST_AVALIACAO.
        '     Se registro existir, retorna True, caso contrário False.
        '     Equivalente a:
        '     SELECT * FROM CHECKLIST_AVALIACOES WHERE (CODCHECKLIST_AVALIACAO = @CodChecklistAvaliacao) 
        '</summary>        
        Public Function Carrega(ByVal CodChecklistAvaliacao As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
            Return DBChecklistAvaliacao.Carrega(Me, CodChecklistAvaliacao, Trans)
        End Function

        '<summary>
        '  Carrega uma instância de BOChecklistAvaliacao com os dados do registro
        '     da tabela CHECKLIST_AVALIACOES com base na chave alternativa
        '     AK1. Se registro existir, retorna True, caso
        '     contrário False.
        '     Equivalente a:
        '     SELECT * FROM CHECKLIST_AVALIACOES WHERE (CODCHECKLIST_TIPO = @CodChecklistTipo) And
        '     (COD_USUARIO = @CodUsuario) And
        '     (DATAHORA = @Datahora) 
        '</summary>        
        Public Function CarregaAK1(ByVal CodChecklistTipo As Integer, ByVal CodUsuario As Integer, ByVal Datahora As DateTime, Optional ByVal Trans As Object = Nothing) As Boolean
            ' Datahora is part of the lookup and is compared by equality. A time that differs in
            ' any part finds no row and returns False.
            Return CType(DBChecklistAvaliacao.CarregaAK1(Me, CodChecklistTipo, CodUsuario, Datahora, Trans), Boolean)
        End Function

        '<summary>
        '  Carrega uma lista de BOChecklistAvaliacao com
        '     os dados oriundos do critério passado por parâmetro.
        '     Equivalente a:
        '     SELECT TOP X ... FROM CHECKLIST_AVALIACOES WHERE {ConstrutorCriterio} ORDER BY {Ordem}
        '</summary>        
        Public Shared Sub CarregaListaAK1(oList As Object, ByVal Filtro As FiltroChecklistAvaliacao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
            ' This runs the same query as CarregaListaAK1Excecao, with no exception list.
            DBChecklistAvaliacao.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
        End Sub

        '<summary>
        '  Carrega uma lista de BOChecklistAvaliacao com os dados oriundos do critério passado por parâmetro,
        '     ignorando os registros especificados por oExceptionList.
        '     Equivalente a:
        '     SELECT TOP X ... FROM CHECKLIST_AVALIACOES WHERE {ConstrutorCriterio} ORDER BY {Ordem}
        '</summary>        
        Public Shared Sub CarregaListaAK1Excecao(oList As Object, ByVal Filtro As FiltroChecklistAvaliacao, oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
            DBChecklistAvaliacao.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
        End Sub

        '<summary>
        '     Carrega um array de BOChecklistAvaliacao com os dados oriundos do critério passado por parâmetro.
        '     Equivalente a:
        '     SELECT TOP X ... FROM CHECKLIST_AVALIACOES WHERE {ConstrutorCriterio} ORDER BY {Ordem}
        '</summary>        
        Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistAvaliacao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOChecklistAvaliacao()
            Return DBChecklistAvaliacao.CarregaArray(Filtro, nMaxReg, Trans)
        End Function

        '<summary>
        '  Tenta salvar os dados de uma instância de BOChecklistAvaliacao.
        '     Caso CodChecklistAvaliacao esteja preenchido, então a tenta alterar.
        '     Caso contrário tenta inserir e ao fim da inserção, retorna o código gerado para 
        '     CodChecklistAvaliacao.
        '</summary>
        Public Sub Salva(Optional ByVal Trans As Object = Nothing)
            ' Six fields are required, checked in this order, and the first missing one throws
            ' before the database call. SemPendencias must be set to True or False explicitly,
            ' because Nothing is rejected. Equipe and Veiculo are both mandatory, so a team-only
            ' or vehicle-only inspection cannot be saved. CodChecklistAvaliacao and Tstamp are not
            ' checked.
            If Not Me._CodChecklistTipo.HasValue Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistAvaliacoesColCodChecklistTipo")))
            If Not Me._CodEquipe.HasValue Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistAvaliacoesColCodEquipe")))
            If Not Me._CodUsuario.HasValue Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistAvaliacoesColCodUsuario")))
            If Not Me._CodVeiculo.HasValue Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistAvaliacoesColCodVeiculo")))
            If Not Me._Datahora.HasValue Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistAvaliacoesColDatahora")))
            If Not Me._SemPendencias.HasValue Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistAvaliacoesColSemPendencias")))
            DBChecklistAvaliacao.Salva(Me, Trans)
        End Sub

        '<summary>
        ' Remove o registro std da tabela CHECKLIST_AVALIACOES através da chave primária.
        '     Equivalente a:
        '     DELETE FROM CHECKLIST_AVALIACOES WHERE (CODCHECKLIST_AVALIACAO = @CodChecklistAvaliacao) 
        '</summary>
        Public Sub Remove(Optional ByVal Trans As Object = Nothing)
            ' Removal needs both the key and Tstamp. A new instance, or one with only the key
            ' filled, throws.
            If Not Me._CodChecklistAvaliacao.HasValue Then Throw New ApplicationException(String.Format("Este {0} ainda não foi salvo no banco de dados para poder ser removido.", ML.Valor("TabCHECKLIST_AVALIACOESSingular")))
            If Not Me._Tstamp.HasValue Then Throw New ApplicationException(String.Format("Este {0} ainda não foi salvo no banco de dados para poder ser removido.", ML.Valor("TabCHECKLIST_AVALIACOESSingular")))
            DBChecklistAvaliacao.Remove(Me, Trans)
        End Sub

#End Region

    End Class

End Namespace
