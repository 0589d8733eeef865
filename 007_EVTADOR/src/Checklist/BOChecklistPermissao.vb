Imports TeldeRex

Namespace Checklist
    ''' <summary>
    ''' A named permission with a type. Its TipoPermissao cannot change once the permission is
    ''' assigned to any user or team.
    ''' </summary>
    Public Class BOChecklistPermissao
        Protected Friend _Ativo As Boolean?
        Protected Friend _CodChecklistPermissao As Integer?
        Protected Friend _Nome As String
        Protected Friend _TipoPermissao As Integer?
        Protected Friend _Tstamp As Integer?


        Public Property Ativo() As Boolean?
            Get
                Return _Ativo
            End Get
            Set(value As Boolean?)
                _Ativo = value
            End Set
        End Property

        Public Property CodChecklistPermissao() As Integer?
            Get
                Return _CodChecklistPermissao
            End Get
            Set(value As Integer?)
                _CodChecklistPermissao = value
            End Set
        End Property

        Public Property Nome() As String
            Get
                Return _Nome
            End Get
            Set(value As String)
                ' Nothing and empty strings pass this setter; Salva rejects them later. Only the
                ' length limit of 20 is enforced here.
                If Not value Is Nothing Then
                    If value.Length > 20 Then
                        Throw New ApplicationException(String.Format("{1} só pode aceitar valores de até 20 caracteres. O valor '{0}' não é válido.", value, ML.Valor("frmChecklistPermissoesColNome")))
                    End If
                End If
                _Nome = value
            End Set
        End Property

        Public Property TipoPermissao() As Integer?
            Get
                Return _TipoPermissao
            End Get
            Set(value As Integer?)
                _TipoPermissao = value
            End Set
        End Property

        Public Property Tstamp() As Integer?
            Get
                Return _Tstamp
            End Get
            Set(value As Integer?)
                _Tstamp = value
            End Set
        End Property

        ''' <summary>
        ''' Retorna indicação se a permissão está em uso
        ''' </summary>
        Public ReadOnly Property EmUso(Optional trans As Object = Nothing) As Boolean
            Get
                ' An unsaved permission cannot be referenced, so it is never in use. Users are
                ' checked before teams, and each query is capped at 1 row because only existence
                ' matters.
                If Me.CodChecklistPermissao.HasValue Then
                    If BOChecklistPermissaoUsuario.CarregaArray(New FiltroChecklistPermissaoUsuario With {.CodChecklistPermissao = Me.CodChecklistPermissao}, 1, trans).Count > 0 Then
                        Return True
                    Else
                        Return BOChecklistPermissaoEquipe.CarregaArray(New FiltroChecklistPermissaoEquipe With {.CodChecklistPermissao = Me.CodChecklistPermissao}, 1, trans).Count > 0
                    End If
                Else
                    Return False
                End If
            End Get
        End Property


        ''' <summary>
        '''     Rotina que limpa as propriedades do objeto.
        ''' </summary>
        Protected Sub ZeraObjeto()
            _Ativo = Nothing
            _CodChecklistPermissao = Nothing
            ' Nome is reset to an empty string rather than Nothing; Salva rejects both.
            _Nome = String.Empty
            _TipoPermissao = Nothing
            _Tstamp = Nothing
        End Sub

        ''' <summary>
        '''     Rotina para carregamento do objeto.
        ''' </summary>
        Public Function Carrega(
                              ByVal CodChecklistPermissao As Integer,
                              Optional ByVal Trans As Object = Nothing) As Boolean

            Return DBChecklistPermissao.Carrega(Me, CodChecklistPermissao, Trans)

        End Function

        ''' <summary>
        '''     Procura por Checklist Permissao a partir de AK1EXTCHK_PERMISSOES.
        ''' </summary>
        Public Function CarregaAK1(
                              ByVal FiltroNome As String,
                              Optional ByVal Trans As Object = Nothing) As Boolean

            Return DBChecklistPermissao.CarregaAK1(Me, FiltroNome, Trans)

        End Function

        ''' <summary>
        '''     Carrega uma lista com todos os Checklist Permissao no banco de dados que são
        '''     compatíveis com o conteúdo de um objeto filtro deste tipo.
        ''' </summary>
        Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroChecklistPermissao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)

            DBChecklistPermissao.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)

        End Sub

        ''' <summary>
        '''     Carrega uma lista com todos os Checklist Permissao no banco de dados que são
        '''     compatíveis com o conteúdo de um objeto filtro deste tipo,
        '''     exceto se estiver presente em uma lista de exceção.
        ''' </summary>
        Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
                                          ByVal Filtro As FiltroChecklistPermissao, _
                                          ByVal oExceptionList As Object, _
                                          Optional ByVal nMaxReg As Integer = 0, _
                                          Optional ByVal Trans As Object = Nothing)

            DBChecklistPermissao.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)

        End Sub


        ''' <summary>
        '''     Carrega um array de tipo BOChecklistPermissao com todos os Checklist Permissao 
        '''     no banco de dados que são compatíveis com um objeto do tipo FiltroChecklistPermissao.
        ''' </summary>
        Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistPermissao, _
                                     Optional ByVal nMaxReg As Integer = 0, _
                                     Optional ByVal Trans As Object = Nothing) As BOChecklistPermissao()

            Return DBChecklistPermissao.CarregaArray(Filtro, nMaxReg, Trans)

        End Function

        ''' <summary>
        '''     Rotina para salvar o estado atual do objeto no banco de dados.
        ''' </summary>
        Public Sub Salva(Optional ByVal Trans As Object = Nothing)
            ' A name of only spaces counts as missing.
            If String.IsNullOrWhiteSpace(_Nome) Then
                Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistPermissoesColNome")))
            End If

            If Not _TipoPermissao.HasValue Then
                Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistPermissoesColTipoPermissao")))
            End If

            If Not _Ativo.HasValue Then
                Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistPermissoesColAtivo")))
            End If

            ' Runs after the required-field checks and before the write, using the same
            ' transaction, so a forbidden change stops the save before anything is stored.
            AvaliaUso(Trans)

            DBChecklistPermissao.Salva(Me, Trans)

        End Sub

        ''' <summary>
        ''' New permissions are skipped. For saved ones, the stored copy is reloaded and compared
        ''' with the current TipoPermissao. Only a change of TipoPermissao is blocked while the
        ''' permission is in use; Nome and Ativo may still change.
        ''' </summary>
        Private Sub AvaliaUso(trans As Object)
            If Me.CodChecklistPermissao.HasValue Then
                Dim ckOld As New BOChecklistPermissao
                ckOld.Carrega(CodChecklistPermissao.Value, trans)
                If BOMisc.Mudou(ckOld.TipoPermissao, TipoPermissao) Then
                    If EmUso(trans) Then
                        Throw New ApplicationException("" & ML.Valor("frmChecklistPermissoesColTipoPermissao") & ": Não pode ser alterado. Permissão está referenciada em grupos ou atribuída a usuários.")
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        '''     Rotina para remover o objeto do banco de dados.
        ''' </summary>
        Public Sub Remove(Optional ByVal Trans As Object = Nothing)
            If Not _CodChecklistPermissao.HasValue Then
                Throw New ApplicationException(String.Format("Este {0} ainda não foi salvo no banco de dados para poder ser removido.", ML.Valor("TabCHECKLIST_PERMISSOESSingular")))
            End If
            If Not _Tstamp.HasValue Then
                Throw New ApplicationException(String.Format("Este {0} ainda não foi salvo no banco de dados para poder ser removido.", ML.Valor("TabCHECKLIST_PERMISSOESSingular")))
            End If

            DBChecklistPermissao.Remove(Me, Trans)

        End Sub
    End Class
End Namespace
