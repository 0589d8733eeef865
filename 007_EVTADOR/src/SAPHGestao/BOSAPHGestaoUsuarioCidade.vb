Imports TeldeRex
Namespace SAPHGestao
''' <summary>
''' Objeto de negócio da tabela SAPH_GESTAO_USUARIO_CIDADE.
''' </summary>
Public Class BOSAPHGestaoUsuarioCidade
#Region "Atributos Internos"
    Protected Friend _CodUsuario As Nullable(Of Integer)
    ''' <summary>
    ''' Cache for the Usuario property; Carrega and ZeraObjeto clear it so that the next read
    ''' reloads.
    ''' </summary>
    Protected Friend _refCodUsuario As BOUsuario
    Protected Friend _CodUsuarioCidade As Nullable(Of Integer)
    Protected Friend _CodCidade As Nullable(Of Integer)
    ''' <summary>
    ''' Cache for the Cidade property, cleared the same way as _refCodUsuario.
    ''' </summary>
    Protected Friend _refCodCidade As BOCidade
    Protected Friend _Tstamp As Nullable(Of Integer)
#End Region
#Region "Propriedades Públicas"
    ''' <summary>
    ''' Código do usuário.
    ''' </summary>
    Public Property [CodUsuario]() As Nullable(Of Integer)
        Get
            Return _CodUsuario
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodUsuario = Value
        End Set
    End Property

    ''' <summary>
    ''' Propriedade de FK.
    ''' </summary>
    Public ReadOnly Property [Usuario]() As BOUsuario
        Get
            ' Reloads the cached BOUsuario when it was never built, when _CodUsuario is Nothing,
            ' when its CodUsuario is Nothing, or when the two keys differ. Otherwise it returns
            ' the cache without touching the database.
            Dim bCarrega As Boolean = False

            ' Caso o objeto de referência nunca tenha sido instanciado,
            ' Instancia o objeto de referência.
            If _refCodUsuario Is Nothing Then
                _refCodUsuario = New BOUsuario()
                bCarrega = True
            End If

            ' Caso o atributo interno não esteja preenchido
            If Not bCarrega And _CodUsuario Is Nothing Then
                bCarrega = True
            End If

            ' Caso a chave primária do objeto de referência não esteja preenchida
            If Not bCarrega And _refCodUsuario.CodUsuario Is Nothing Then
                bCarrega = True
            End If

            ' Caso a chave primária do objeto de referência esteja 
            ' diferente do atributo interno
            If Not bCarrega Then
                ' Both keys have values at this point, so the Nullable comparison yields a real
                ' True or False. Example: a cached 7 against a _CodUsuario of 9 reloads user 9.
                If Not _refCodUsuario.CodUsuario = _CodUsuario Then
                    bCarrega = True
                End If
            End If

            ' Caso necessário, carrega o objeto de referência
            If bCarrega Then
                ' With no key the getter hands back a new empty BOUsuario, never Nothing. Because
                ' bCarrega is always True in that case, each read builds another one.
                If _CodUsuario Is Nothing Then
                    _refCodUsuario = New BOUsuario()
                Else
                    ' The Boolean from Carrega is not checked; the cached object is returned
                    ' either way.
                    _refCodUsuario.Carrega(_CodUsuario)
                End If
            End If
            Return _refCodUsuario
        End Get
    End Property

    ''' <summary>
    ''' Código (Chave primária).
    ''' </summary>
    Public Property [CodUsuarioCidade]() As Nullable(Of Integer)
        Get
            Return _CodUsuarioCidade
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodUsuarioCidade = Value
        End Set
    End Property

    Public Property [CodCidade]() As Nullable(Of Integer)
        Get
            Return _CodCidade
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodCidade = Value
        End Set
    End Property

    ''' <summary>
    ''' Propriedade de FK.
    ''' </summary>
    Public ReadOnly Property [Cidade]() As BOCidade
        Get
            ' Same rules as Usuario, applied to _CodCidade and BOCidade.CodCidade.
            Dim bCarrega As Boolean = False

            ' Caso o objeto de referência nunca tenha sido instanciado,
            ' Instancia o objeto de referência.
            If _refCodCidade Is Nothing Then
                _refCodCidade = New BOCidade()
                bCarrega = True
            End If

            ' Caso o atributo interno não esteja preenchido
            If Not bCarrega And _CodCidade Is Nothing Then
                bCarrega = True
            End If

            ' Caso a chave primária do objeto de referência não esteja preenchida
            If Not bCarrega And _refCodCidade.CodCidade Is Nothing Then
                bCarrega = True
            End If

            ' Caso a chave primária do objeto de referência esteja 
            ' diferente do atributo interno
            If Not bCarrega Then
                ' Reached only when both city keys hold values; a mismatch such as 3 against 5
                ' reloads city 5.
                If Not _refCodCidade.CodCidade = _CodCidade Then
                    bCarrega = True
                End If
            End If

            ' Caso necessário, carrega o objeto de referência
            If bCarrega Then
                ' A missing _CodCidade yields a new empty BOCidade on every read.
                If _CodCidade Is Nothing Then
                    _refCodCidade = New BOCidade()
                Else
                    _refCodCidade.Carrega(_CodCidade)
                End If
            End If
            Return _refCodCidade
        End Get
    End Property

    ''' <summary>
    ''' Timestamp para gerenciamento da concorrência otimista.
    ''' </summary>
    Public Property [Tstamp]() As Nullable(Of Integer)
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _Tstamp = Value
        End Set
    End Property
#End Region

#Region "Construtor"
    Public Sub New()
    End Sub
#End Region

#Region "Métodos/Funções - Privados"
    ''' <summary>
    ''' Also clears both cached references, so Usuario and Cidade start empty on the next read.
    ''' </summary>
    Protected Sub ZeraObjeto()
        Me._CodUsuario = Nothing
        Me._refCodUsuario = Nothing
        Me._CodUsuarioCidade = Nothing
        Me._CodCidade = Nothing
        Me._refCodCidade = Nothing
        Me._Tstamp = Nothing
    End Sub
#End Region

#Region "Métodos/Funções - Públicos"
    ''' <summary>
    ''' Carrega um registro da tabela SAPH_GESTAO_USUARIO_CIDADE .
    ''' </summary>
    ''' <param name="Trans">Ponteiro da transação de banco de dados utilizada.</param>
    Public Overloads Function Carrega(ByVal CodUsuarioCidade As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        ' The cached references are dropped even when the load returns False, so no earlier
        ' Usuario or Cidade object outlives a load.
        Dim ret = DBSAPHGestaoUsuarioCidade.Carrega(Me, CodUsuarioCidade, Trans)
        _refCodUsuario = Nothing
        _refCodCidade = Nothing
        Return ret
    End Function

    ''' <summary>
    ''' Carrega um registro da tabela SAPH_GESTAO_USUARIO_CIDADE  pela chave AK "SAPH_GESTAO_USUARIO_CIDADE_AK1".
    ''' </summary>
    ''' <param name="Trans">Ponteiro da transação de banco de dados utilizada.</param>
    Public Overloads Function CarregaAK1(ByVal CodUsuario As Nullable(Of Integer), _
                                ByVal CodCidade As Nullable(Of Integer), _
                                Optional ByVal Trans As Object = Nothing) As Boolean
        ' Unlike Carrega, this keeps the cached references. The Usuario and Cidade getters still
        ' reload when the stored key no longer matches.
        Return DBSAPHGestaoUsuarioCidade.CarregaAK1(Me, CodUsuario, CodCidade, Trans)

    End Function

    ''' <summary>
    ''' Carrega um List com registros da tabela SAPH_GESTAO_USUARIO_CIDADE .
    ''' </summary>
    ''' <param name="oList">Objeto list de retorno.</param> 
    ''' <param name="Trans">Ponteiro da transação de banco de dados utilizada.</param>
    ''' <remarks>Ao fim da execução do método, o list oList contém vários objetos do tipo BOSAPHGestaoUsuarioCidade.</remarks>
    Public Overloads Shared Sub CarregaListaAK1(ByVal oList As Object, _
                                               ByVal Filtro As FiltroSAPHGestaoUsuarioCidade, _
                                               Optional ByVal nMaxReg As Integer = 0, _
                                               Optional ByVal Trans As Object = Nothing)

        ' Passing Nothing as the exception list returns only the rows inside the filter.
        DBSAPHGestaoUsuarioCidade.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' Carrega um array com registros da tabela SAPH_GESTAO_USUARIO_CIDADE .
    ''' </summary>
    ''' <param name="Trans">Ponteiro da transação de banco de dados utilizada.</param>
    Public Overloads Shared Function CarregaArray(ByVal Filtro As FiltroSAPHGestaoUsuarioCidade, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOSAPHGestaoUsuarioCidade()
        Return DBSAPHGestaoUsuarioCidade.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' Carrega um list com registros da tabela SAPH_GESTAO_USUARIO_CIDADE  pela chave AK "SAPH_GESTAO_USUARIO_CIDADE_AK1".
    ''' </summary>
    ''' <param name="oList">Objeto list de retorno.</param>
    ''' <param name="oExceptionList">Objeto list de exceções.</param> 
    ''' <param name="Trans">Ponteiro da transação de banco de dados utilizada.</param>
    ''' <remarks>Ao fim da execução do método, o list oList contém vários objetos dentro do escopo do filtro, 
    ''' e o list oExceptionList contém vários objetos fora do escopo do filtro.</remarks>
    Public Overloads Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroSAPHGestaoUsuarioCidade, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBSAPHGestaoUsuarioCidade.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' Carrega um List com registros da tabela SAPH_GESTAO_USUARIO_CIDADE  pela Foreign Key "Relationship".
    ''' </summary>
    ''' <param name="oList">Objeto list de retorno.</param>
    ''' <param name="CodUsuario">Chave estrangeira.</param> 
    ''' <param name="Dentro">Indica se traz itens da lista dentro do escopo (Dentro = True) ou itens que estejam fora do escopo (Dentro = False).</param>
    ''' <param name="Trans">Ponteiro da transação de banco de dados utilizada.</param>
    ''' <remarks>Em List oList retornam objetos do tipo BOSAPHGestaoUsuarioCidade.</remarks>
    Public Overloads Shared Sub CarregaListaFKCodUsuario(ByVal oList As Object, ByVal CodUsuario As Nullable(Of Integer), ByVal Dentro As Boolean, ByVal Filtro As FiltroSAPHGestaoUsuarioCidade, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        ' Dentro = True returns the rows inside the filter scope for this CodUsuario; False
        ' returns the rows outside it.
        DBSAPHGestaoUsuarioCidade.CarregaListaFKCodUsuario(oList, CodUsuario, Dentro, Filtro, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' Carrega um List com registros da tabela SAPH_GESTAO_USUARIO_CIDADE  pela Foreign Key "Relationship".
    ''' </summary>
    ''' <param name="oList">Objeto list de retorno.</param>
    ''' <param name="CodCidade">Chave estrangeira.</param> 
    ''' <param name="Dentro">Indica se traz itens da lista dentro do escopo (Dentro = True) ou itens que estejam fora do escopo (Dentro = False).</param>
    ''' <param name="Trans">Ponteiro da transação de banco de dados utilizada.</param>
    ''' <remarks>Em List oList retornam objetos do tipo BOSAPHGestaoUsuarioCidade.</remarks>
    Public Overloads Shared Sub CarregaListaFKCodCidade(ByVal oList As Object, ByVal CodCidade As Nullable(Of Integer), ByVal Dentro As Boolean, ByVal Filtro As FiltroSAPHGestaoUsuarioCidade, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBSAPHGestaoUsuarioCidade.CarregaListaFKCodCidade(oList, CodCidade, Dentro, Filtro, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' Salva um List com registros da tabela SAPH_GESTAO_USUARIO_CIDADE  pela Foreign Key "Relationship".
    ''' </summary>
    ''' <param name="oList">Objeto list de retorno.</param>
    ''' <param name="CodUsuario">Chave estrangeira.</param>
    ''' <remarks>Em List oList retornam objetos do tipo BOSAPHGestaoUsuarioCidade.</remarks>
    Public Overloads Shared Sub SalvaListaCodUsuario(ByVal oList As Object, ByVal CodUsuario As Nullable(Of Integer))
        ' Takes no transaction argument, so this save cannot join a caller's transaction.
        DBSAPHGestaoUsuarioCidade.SalvaListaCodUsuario(oList, CodUsuario)
    End Sub

    ''' <summary>
    ''' Salva um List com registros da tabela SAPH_GESTAO_USUARIO_CIDADE  pela Foreign Key "Relationship2".
    ''' </summary>
    ''' <param name="oList">Objeto list de retorno.</param>
    ''' <param name="CodCidade">Chave estrangeira.</param>
    ''' <remarks>Em List oList retornam objetos do tipo BOSAPHGestaoUsuarioCidade.</remarks>
    Public Overloads Shared Sub SalvaListaCodCidade(ByVal oList As Object, ByVal CodCidade As Nullable(Of Integer))
        DBSAPHGestaoUsuarioCidade.SalvaListaCodCidade(oList, CodCidade)
    End Sub

    ''' <summary>
    ''' Salva o registro da tabela SAPH_GESTAO_USUARIO_CIDADE .
    ''' </summary>
    ''' <param name="Trans">Ponteiro da transação de banco de dados utilizada.</param>
    Public Overloads Sub Salva(Optional ByVal Trans As Object = Nothing)

        ' Valida os atributos NOT NULL
        If Me._CodUsuario Is Nothing Then
            ' Both keys are required and CodUsuario is checked first; the message text comes from
            ' ML.Valor resources.
            Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmUsuariosPerfisColCOD_USUARIO")))
        End If
        If Me._CodCidade Is Nothing Then
            Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmUsuariosPerfisColCOD_PERFIL")))
        End If

        DBSAPHGestaoUsuarioCidade.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' Método de remoção de um objeto do tipo BOSAPHGestaoUsuarioCidade .
    ''' </summary>
    ''' <param name="Trans">Ponteiro da transação de banco de dados utilizada.</param>
    Public Overloads Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Removal needs both the key and Tstamp, the optimistic-concurrency stamp; an object built
        ' with only CodUsuarioCidade is rejected.
        If Me._CodUsuarioCidade Is Nothing Then
            Throw New System.ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabUSUARIOS_PERFISSingular").ToLower))
        End If
        If Me._Tstamp Is Nothing Then
            Throw New System.ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabUSUARIOS_PERFISSingular").ToLower))
        End If
        DBSAPHGestaoUsuarioCidade.Remove(Me, Trans)
    End Sub

    ''' <summary>
    ''' Método de remoção de um objeto do tipo BOSAPHGestaoUsuarioCidade .
    ''' </summary>
    ''' <param name="Trans">Ponteiro da transação de banco de dados utilizada.</param>
    Public Overloads Shared Sub Remove(ByVal filtro As FiltroSAPHGestaoUsuarioCidade, Optional ByVal Trans As Object = Nothing)
        ' Refuses a Nothing filter or one that reports EhVazio, so this bulk delete always runs
        ' with some criterion.
        If filtro Is Nothing OrElse filtro.EhVazio Then Throw New ApplicationException("Remoção sem filtro não permitida.")
        DBSAPHGestaoUsuarioCidade.Remove(filtro, Trans)
    End Sub
#End Region

End Class
End Namespace
