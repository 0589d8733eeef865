Imports TeldeRex
Namespace SAPHGestao
''' <summary>
''' Objeto de negócio da tabela SAPH_GESTAO_USUARIO_SERVICO.
''' </summary>
Public Class BOSAPHGestaoUsuarioServico
#Region "Atributos Internos"
    Protected Friend _CodUsuario As Nullable(Of Integer)
    ''' <summary>
    ''' Cache behind the Usuario property; Carrega and ZeraObjeto reset it to Nothing.
    ''' </summary>
    Protected Friend _refCodUsuario As BOUsuario
    Protected Friend _CodUsuarioServico As Nullable(Of Integer)
    Protected Friend _CodServico As Nullable(Of Integer)
    ''' <summary>
    ''' Cache behind the Servico property, holding a BOServicoApoio keyed by CodServico.
    ''' </summary>
    Protected Friend _refCodServico As BOServicoApoio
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
            ' The cached BOUsuario is reloaded when it was never built, when _CodUsuario is
            ' Nothing, when its own CodUsuario is Nothing, or when the keys differ. In every other
            ' case no database call is made.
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
                ' Reached only with both keys filled, so this is a plain integer test. A cached 4
                ' against a _CodUsuario of 4 keeps the cache.
                If Not _refCodUsuario.CodUsuario = _CodUsuario Then
                    bCarrega = True
                End If
            End If

            ' Caso necessário, carrega o objeto de referência
            If bCarrega Then
                ' Without a key a new empty BOUsuario is returned, so the getter never yields
                ' Nothing.
                If _CodUsuario Is Nothing Then
                    _refCodUsuario = New BOUsuario()
                Else
                    ' The result of Carrega is ignored; the cached object is returned whatever it
                    ' reports.
                    _refCodUsuario.Carrega(_CodUsuario)
                End If
            End If
            Return _refCodUsuario
        End Get
    End Property

    ''' <summary>
    ''' Código (Chave primária).
    ''' </summary>
    Public Property [CodUsuarioServico]() As Nullable(Of Integer)
        Get
            Return _CodUsuarioServico
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodUsuarioServico = Value
        End Set
    End Property

    Public Property [CodServico]() As Nullable(Of Integer)
        Get
            Return _CodServico
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodServico = Value
        End Set
    End Property

    ''' <summary>
    ''' Propriedade de FK.
    ''' </summary>
    Public ReadOnly Property [Servico]() As BOServicoApoio
        Get
            ' Follows the same reload rules as Usuario, using _CodServico and
            ' BOServicoApoio.CodServico.
            Dim bCarrega As Boolean = False

            ' Caso o objeto de referência nunca tenha sido instanciado,
            ' Instancia o objeto de referência.
            If _refCodServico Is Nothing Then
                _refCodServico = New BOServicoApoio()
                bCarrega = True
            End If

            ' Caso o atributo interno não esteja preenchido
            If Not bCarrega And _CodServico Is Nothing Then
                bCarrega = True
            End If

            ' Caso a chave primária do objeto de referência não esteja preenchida
            If Not bCarrega And _refCodServico.CodServico Is Nothing Then
                bCarrega = True
            End If

            ' Caso a chave primária do objeto de referência esteja 
            ' diferente do atributo interno
            If Not bCarrega Then
                ' Both service keys hold values here; for example, 12 against 15 reloads service
                ' 15.
                If Not _refCodServico.CodServico = _CodServico Then
                    bCarrega = True
                End If
            End If

            ' Caso necessário, carrega o objeto de referência
            If bCarrega Then
                ' A missing _CodServico produces a fresh empty BOServicoApoio on each read.
                If _CodServico Is Nothing Then
                    _refCodServico = New BOServicoApoio()
                Else
                    _refCodServico.Carrega(_CodServico)
                End If
            End If
            Return _refCodServico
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
    ''' Resets the cached references along with the keys.
    ''' </summary>
    Protected Sub ZeraObjeto()
        Me._CodUsuario = Nothing
        Me._refCodUsuario = Nothing
        Me._CodUsuarioServico = Nothing
        Me._CodServico = Nothing
        Me._refCodServico = Nothing
        Me._Tstamp = Nothing
    End Sub
#End Region

#Region "Métodos/Funções - Públicos"
    ''' <summary>
    ''' Carrega um registro da tabela SAPH_GESTAO_USUARIO_SERVICO .
    ''' </summary>
    ''' <param name="Trans">Ponteiro da transação de banco de dados utilizada.</param>
    Public Overloads Function Carrega(ByVal CodUsuarioServico As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        ' Both caches are cleared whatever the load returns, so the next Usuario or Servico read
        ' follows the new keys.
        Dim ret = DBSAPHGestaoUsuarioServico.Carrega(Me, CodUsuarioServico, Trans)
        _refCodUsuario = Nothing
        _refCodServico = Nothing
        Return ret
    End Function

    ''' <summary>
    ''' Carrega um registro da tabela SAPH_GESTAO_USUARIO_SERVICO  pela chave AK "SAPH_GESTAO_USUARIO_SERVICO_AK1".
    ''' </summary>
    ''' <param name="Trans">Ponteiro da transação de banco de dados utilizada.</param>
    Public Overloads Function CarregaAK1(ByVal CodUsuario As Nullable(Of Integer), _
                                ByVal CodServico As Nullable(Of Integer), _
                                Optional ByVal Trans As Object = Nothing) As Boolean
        ' The caches are left in place here; the getters still reload whenever a stored key no
        ' longer matches.
        Return DBSAPHGestaoUsuarioServico.CarregaAK1(Me, CodUsuario, CodServico, Trans)

    End Function

    ''' <summary>
    ''' Carrega um List com registros da tabela SAPH_GESTAO_USUARIO_SERVICO  pela chave AK "SAPH_GESTAO_USUARIO_SERVICO_AK1".
    ''' </summary>
    ''' <param name="oList">Objeto list de retorno.</param>  
    ''' <param name="Trans">Ponteiro da transação de banco de dados utilizada.</param>
    ''' <remarks>Ao fim da execução do método, o list oList contém vários objetos do tipo BOSAPHGestaoUsuarioServico.</remarks>
    Public Overloads Shared Sub CarregaListaAK1(ByVal oList As Object, _
                                               ByVal Filtro As FiltroSAPHGestaoUsuarioServico, _
                                               Optional ByVal nMaxReg As Integer = 0, _
                                               Optional ByVal Trans As Object = Nothing)

        ' Nothing as the exception list means only rows inside the filter scope come back.
        DBSAPHGestaoUsuarioServico.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' Carrega um list com registros da tabela SAPH_GESTAO_USUARIO_SERVICO  pela chave AK "SAPH_GESTAO_USUARIO_SERVICO_AK1".
    ''' </summary>
    ''' <param name="oList">Objeto list de retorno.</param>
    ''' <param name="oExceptionList">Objeto list de exceções.</param> 
    ''' <param name="Trans">Ponteiro da transação de banco de dados utilizada.</param>
    ''' <remarks>Ao fim da execução do método, o list oList contém vários objetos dentro do escopo do filtro, 
    ''' e o list oExceptionList contém vários objetos fora do escopo do filtro.</remarks>
    Public Overloads Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroSAPHGestaoUsuarioServico, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBSAPHGestaoUsuarioServico.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' Carrega um array com registros da tabela SAPH_GESTAO_USUARIO_SERVICO .
    ''' </summary>
    ''' <param name="Trans">Ponteiro da transação de banco de dados utilizada.</param>
    Public Overloads Shared Function CarregaArray(ByVal Filtro As FiltroSAPHGestaoUsuarioServico, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOSAPHGestaoUsuarioServico()
        Return DBSAPHGestaoUsuarioServico.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' Carrega um List com registros da tabela SAPH_GESTAO_USUARIO_SERVICO  pela Foreign Key "Relationship".
    ''' </summary>
    ''' <param name="oList">Objeto list de retorno.</param>
    ''' <param name="CodUsuario">Chave estrangeira.</param> 
    ''' <param name="Dentro">Indica se traz itens da lista dentro do escopo (Dentro = True) ou itens que estejam fora do escopo (Dentro = False).</param>
    ''' <param name="Trans">Ponteiro da transação de banco de dados utilizada.</param>
    ''' <remarks>Em List oList retornam objetos do tipo BOSAPHGestaoUsuarioServico.</remarks>
    Public Overloads Shared Sub CarregaListaFKCodUsuario(ByVal oList As Object, ByVal CodUsuario As Nullable(Of Integer), ByVal Dentro As Boolean, ByVal Filtro As FiltroSAPHGestaoUsuarioServico, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBSAPHGestaoUsuarioServico.CarregaListaFKCodUsuario(oList, CodUsuario, Dentro, Filtro, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' Carrega um List com registros da tabela SAPH_GESTAO_USUARIO_SERVICO  pela Foreign Key "Relationship".
    ''' </summary>
    ''' <param name="oList">Objeto list de retorno.</param>
    ''' <param name="CodServico">Chave estrangeira.</param> 
    ''' <param name="Dentro">Indica se traz itens da lista dentro do escopo (Dentro = True) ou itens que estejam fora do escopo (Dentro = False).</param>
    ''' <param name="Trans">Ponteiro da transação de banco de dados utilizada.</param>
    ''' <remarks>Em List oList retornam objetos do tipo BOSAPHGestaoUsuarioServico.</remarks>
    Public Overloads Shared Sub CarregaListaFKCodServico(ByVal oList As Object, ByVal CodServico As Nullable(Of Integer), ByVal Dentro As Boolean, ByVal Filtro As FiltroSAPHGestaoUsuarioServico, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        ' Dentro = True returns the rows inside the scope for this CodServico; False returns the
        ' rows outside it.
        DBSAPHGestaoUsuarioServico.CarregaListaFKCodServico(oList, CodServico, Dentro, Filtro, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' Salva um List com registros da tabela SAPH_GESTAO_USUARIO_SERVICO  pela Foreign Key "Relationship".
    ''' </summary>
    ''' <param name="oList">Objeto list de retorno.</param>
    ''' <param name="CodUsuario">Chave estrangeira.</param>
    ''' <remarks>Em List oList retornam objetos do tipo BOSAPHGestaoUsuarioServico.</remarks>
    Public Overloads Shared Sub SalvaListaCodUsuario(ByVal oList As Object, ByVal CodUsuario As Nullable(Of Integer))
        ' Has no transaction parameter, so it cannot run inside a caller's transaction.
        DBSAPHGestaoUsuarioServico.SalvaListaCodUsuario(oList, CodUsuario)
    End Sub

    ''' <summary>
    ''' Salva um List com registros da tabela SAPH_GESTAO_USUARIO_SERVICO  pela Foreign Key "Relationship2".
    ''' </summary>
    ''' <param name="oList">Objeto list de retorno.</param>
    ''' <param name="CodServico">Chave estrangeira.</param>
    ''' <remarks>Em List oList retornam objetos do tipo BOSAPHGestaoUsuarioServico.</remarks>
    Public Overloads Shared Sub SalvaListaCodServico(ByVal oList As Object, ByVal CodServico As Nullable(Of Integer))
        DBSAPHGestaoUsuarioServico.SalvaListaCodServico(oList, CodServico)
    End Sub

    ''' <summary>
    ''' Salva o registro da tabela SAPH_GESTAO_USUARIO_SERVICO .
    ''' </summary>
    ''' <param name="Trans">Ponteiro da transação de banco de dados utilizada.</param>
    Public Overloads Sub Salva(Optional ByVal Trans As Object = Nothing)

        ' Valida os atributos NOT NULL
        If Me._CodUsuario Is Nothing Then
            ' CodUsuario is checked before CodServico; the first missing one throws with a message
            ' from ML.Valor.
            Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmUsuariosPerfisColCOD_USUARIO")))
        End If
        If Me._CodServico Is Nothing Then
            Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmUsuariosPerfisColCOD_PERFIL")))
        End If

        ' Reached only with both keys set; BOSAPHGestaoUsuario.CopiaConfiguracaoPessoa calls this
        ' inside its transaction.
        DBSAPHGestaoUsuarioServico.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' Método de remoção de um objeto do tipo BOSAPHGestaoUsuarioServico .
    ''' </summary>
    ''' <param name="Trans">Ponteiro da transação de banco de dados utilizada.</param>
    Public Overloads Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Both the key and Tstamp, the optimistic-concurrency stamp, must be set; a hand-built
        ' object with only CodUsuarioServico is rejected.
        If Me._CodUsuarioServico Is Nothing Then
            Throw New System.ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabUSUARIOS_PERFISSingular").ToLower))
        End If
        If Me._Tstamp Is Nothing Then
            Throw New System.ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabUSUARIOS_PERFISSingular").ToLower))
        End If
        DBSAPHGestaoUsuarioServico.Remove(Me, Trans)
    End Sub

    ''' <summary>
    ''' Método de remoção de um objeto do tipo BOSAPHGestaoUsuarioServico .
    ''' </summary>
    ''' <param name="Trans">Ponteiro da transação de banco de dados utilizada.</param>
    Public Overloads Shared Sub Remove(ByVal filtro As FiltroSAPHGestaoUsuarioServico, Optional ByVal Trans As Object = Nothing)
        ' Rejects a Nothing or EhVazio filter, so the bulk delete never runs without a criterion.
        ' BOSAPHGestaoUsuario passes a filter holding CodUsuario.
        If filtro Is Nothing OrElse filtro.EhVazio Then Throw New ApplicationException("Remoção sem filtro não permitida.")
        DBSAPHGestaoUsuarioServico.Remove(filtro, Trans)
    End Sub
#End Region

End Class
End Namespace
