' Business object for a checklist group that holds nullable fields, checks string lengths when
' they are assigned, and passes loading, listing, saving and removal to DBChecklistGrupo. Salva
' checks the required fields first. It then refuses to save an active group that has no active
' questions. Next, AvaliaUso reloads the stored row and blocks a change of TipoObjeto once the
' group has linked types or evaluations, and only then is the row written. The three read-only
' checks query related tables with a limit of one row, so they only test whether matching rows
' exist.
Imports TeldeRex

Namespace Checklist
    Public Class BOChecklistGrupo
        ''' <summary>
        ''' Fields are Protected Friend, so code in the same assembly can set them directly and skip
        ''' the length checks in the property setters.
        ''' </summary>
        Protected Friend _AceitaLacre As Boolean?
        Protected Friend _Ativo As Boolean?
        Protected Friend _CodChecklistGrupo As Integer?
        Protected Friend _Nome As String
        Protected Friend _RegrasObjeto As String
        Protected Friend _TipoObjeto As Integer?
        Protected Friend _Tstamp As Integer?

        Public Property AceitaLacre() As Boolean?
            Get
                Return _AceitaLacre
            End Get
            Set(value As Boolean?)
                _AceitaLacre = value
            End Set
        End Property

        Public Property Ativo() As Boolean?
            Get
                Return _Ativo
            End Get
            Set(value As Boolean?)
                _Ativo = value
            End Set
        End Property

        Public Property CodChecklistGrupo() As Integer?
            Get
                Return _CodChecklistGrupo
            End Get
            Set(value As Integer?)
                _CodChecklistGrupo = value
            End Set
        End Property

        Public Property Nome() As String
            Get
                Return _Nome
            End Get
            Set(value As String)
                ' Nothing is accepted as is; only a non-null string is measured.
                If Not value Is Nothing Then
                    ' A 51-character name throws here, and the field keeps its previous value
                    ' because the assignment below is never reached.
                    If value.Length > 50 Then
                        ' {1} is the localized column label and {0} is the rejected text.
                        Throw New ApplicationException(String.Format("{1} só pode aceitar valores de até 50 caracteres. O valor '{0}' não é válido.", value, ML.Valor("frmChecklistGruposColNome")))
                    End If
                End If
                _Nome = value
            End Set
        End Property

        Public Property RegrasObjeto() As String
            Get
                Return _RegrasObjeto
            End Get
            Set(value As String)
                If Not value Is Nothing Then
                    ' Same rule as Nome, with a limit of 4000 characters; a string of exactly 4000
                    ' passes.
                    If value.Length > 4000 Then
                        Throw New ApplicationException(String.Format("{1} só pode aceitar valores de até 4000 caracteres. O valor '{0}' não é válido.", value, ML.Valor("frmChecklistGruposColRegrasObjeto")))
                    End If
                End If
                _RegrasObjeto = value
            End Set
        End Property

        Public Property TipoObjeto() As Integer?
            Get
                Return _TipoObjeto
            End Get
            Set(value As Integer?)
                _TipoObjeto = value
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

        Public ReadOnly Property AssociadoATipos(Optional trans As Object = Nothing) As Boolean
            Get
                ' A group without a key has not been saved, so nothing can reference it yet.
                If Me.CodChecklistGrupo.HasValue Then
                    ' nMaxReg = 1 caps the query at one row, which is enough to answer whether any
                    ' link exists; trans lets the query run inside the caller's transaction.
                    Return BOChecklistGrupoTipo.CarregaArray(New FiltroChecklistGrupoTipo With {.CodChecklistGrupo = Me.CodChecklistGrupo}, 1, trans).Count > 0
                Else
                    Return False
                End If
            End Get
        End Property

        Public ReadOnly Property SemQuestoes(Optional trans As Object = Nothing) As Boolean
            Get
                ' An unsaved group is reported as having no questions, so Salva rejects it if it
                ' is marked active.
                If Me.CodChecklistGrupo.HasValue Then
                    ' Only questions with QuestaoAtiva = True are counted, so a group whose
                    ' questions are all inactive counts as empty.
                    Return BOChecklistQuestaoGrupo.CarregaArray(
                            New FiltroChecklistQuestaoGrupo With {.CodChecklistGrupo = Me.CodChecklistGrupo, .QuestaoAtiva = True}, 1, trans).Count = 0
                Else
                    Return True
                End If
            End Get
        End Property

        Public ReadOnly Property Avaliado(Optional trans As Object = Nothing) As Boolean
            Get
                If Me.CodChecklistGrupo.HasValue Then
                    ' One matching evaluation row is enough to make this True.
                    Return BOChecklistAvaliacaoGrupo.CarregaArray(
                                New FiltroChecklistAvaliacaoGrupo With {.CodChecklistGrupo = Me.CodChecklistGrupo}, 1, trans).Count > 0
                Else
                    Return False
                End If
            End Get
        End Property

        ''' <summary>
        '''     Rotina que limpa as propriedades do objeto.
        ''' </summary>
        Protected Sub ZeraObjeto()
            _AceitaLacre = Nothing
            _Ativo = Nothing
            _CodChecklistGrupo = Nothing
            ' Strings are reset to String.Empty instead of Nothing; Salva treats both as missing
            ' because it uses IsNullOrWhiteSpace.
            _Nome = String.Empty
            _RegrasObjeto = String.Empty
            _TipoObjeto = Nothing
            _Tstamp = Nothing
        End Sub

        ''' <summary>
        '''     Rotina para carregamento do objeto.
        ''' </summary>
        Public Function Carrega(
                              ByVal CodChecklistGrupo As Integer,
                              Optional ByVal Trans As Object = Nothing) As Boolean

            Return DBChecklistGrupo.Carrega(Me, CodChecklistGrupo, Trans)

        End Function

        ''' <summary>
        '''     Procura por Checklist Grupo a partir de AK1EXTCHK_CHECKLISTSGRUPOS.
        ''' </summary>
        Public Function CarregaAK1(
                              ByVal FiltroNome As String,
                              Optional ByVal Trans As Object = Nothing) As Boolean

            Return DBChecklistGrupo.CarregaAK1(Me, FiltroNome, Trans)

        End Function

        ''' <summary>
        '''     Carrega uma lista com todos os Checklist Grupo no banco de dados que são
        '''     compatíveis com o conteúdo de um objeto filtro deste tipo.
        ''' </summary>
        Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroChecklistGrupo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)

            ' Passing Nothing as the exception list makes this the same as CarregaListaAK1Excecao
            ' with nothing excluded.
            DBChecklistGrupo.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)

        End Sub

        ''' <summary>
        '''     Carrega uma lista com todos os Checklist Grupo no banco de dados que são
        '''     compatíveis com o conteúdo de um objeto filtro deste tipo,
        '''     exceto se estiver presente em uma lista de exceção.
        ''' </summary>
        Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
                                          ByVal Filtro As FiltroChecklistGrupo, _
                                          ByVal oExceptionList As Object, _
                                          Optional ByVal nMaxReg As Integer = 0, _
                                          Optional ByVal Trans As Object = Nothing)

            DBChecklistGrupo.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)

        End Sub


        ''' <summary>
        '''     Carrega um array de tipo BOChecklistGrupo com todos os Checklist Grupo 
        '''     no banco de dados que são compatíveis com um objeto do tipo FiltroChecklistGrupo.
        ''' </summary>
        Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistGrupo, _
                                     Optional ByVal nMaxReg As Integer = 0, _
                                     Optional ByVal Trans As Object = Nothing) As BOChecklistGrupo()

            Return DBChecklistGrupo.CarregaArray(Filtro, nMaxReg, Trans)

        End Function

        ''' <summary>
        '''     Rotina para salvar o estado atual do objeto no banco de dados.
        ''' </summary>
        Public Sub Salva(Optional ByVal Trans As Object = Nothing)
            ' The checks run in this order, so only the first missing field is reported.
            If String.IsNullOrWhiteSpace(_Nome) Then
                Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistGruposColNome")))
            End If

            If Not _TipoObjeto.HasValue Then
                Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistGruposColTipoObjeto")))
            End If

            If Not _Ativo.HasValue Then
                Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistGruposColAtivo")))
            End If

            ' Example: with Ativo = True and zero active questions the save throws; with Ativo =
            ' False the question query is never run. HasValue was checked just above, so the
            ' default is never actually used.
            If _Ativo.GetValueOrDefault(False) AndAlso Me.SemQuestoes(Trans) Then
                Throw New ApplicationException(ML.Valor("wChecklistAvisoGrupoSemQuestoes"))
            End If

            ' This runs before the write, so a blocked type change leaves the database untouched.
            AvaliaUso(Trans)

            DBChecklistGrupo.Salva(Me, Trans)

        End Sub

        Private Sub AvaliaUso(trans As Object)
            ' New groups have no stored version to compare against, so the check is skipped.
            If Me.CodChecklistGrupo.HasValue Then
                Dim ckOld As New BOChecklistGrupo
                ' The stored row is read into a separate object, so the unsaved values on Me are
                ' not overwritten; the Boolean result of Carrega is not checked.
                ckOld.Carrega(CodChecklistGrupo.Value, trans)
                ' Only a change of TipoObjeto is restricted; edits to other fields pass through.
                If BOMisc.Mudou(ckOld.TipoObjeto, TipoObjeto) Then
                    ' Linked types are tested before evaluations, so when both exist the message
                    ' about types is the one shown.
                    If Me.AssociadoATipos(trans) Then
                        Throw New ApplicationException("" & ML.Valor("frmChecklistGruposColTipoObjeto") & ": Não pode ser alterado. Existem tipos associados a este grupo.")
                    ElseIf Me.Avaliado(trans) Then
                        Throw New ApplicationException("" & ML.Valor("frmChecklistGruposColTipoObjeto") & ": Não pode ser alterado pois grupo possui avaliações.")
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        '''     Rotina para remover o objeto do banco de dados.
        ''' </summary>
        Public Sub Remove(Optional ByVal Trans As Object = Nothing)
            ' Both the key and Tstamp must be present before the row is passed to
            ' DBChecklistGrupo.Remove.
            If Not _CodChecklistGrupo.HasValue Then
                Throw New ApplicationException(String.Format("Este {0} ainda não foi salvo no banco de dados para poder ser removido.", ML.Valor("TabCHECKLIST_GRUPOSSingular")))
            End If
            If Not _Tstamp.HasValue Then
                Throw New ApplicationException(String.Format("Este {0} ainda não foi salvo no banco de dados para poder ser removido.", ML.Valor("TabCHECKLIST_GRUPOSSingular")))
            End If

            DBChecklistGrupo.Remove(Me, Trans)

        End Sub

        ''' <summary>
        ''' Retorna a lista de checklists de grupos a serem respondidos pelo usuário
        ''' </summary>
        Public Shared Function ChecklistsGruposAResponder(CodUsuario As Integer, CodTipoEquipe As Integer, CodChecklistTipo As Integer, Optional Trans As Object = Nothing) As List(Of BOChecklistGrupo)
            ' The query and any filtering by user, team type and checklist type happen entirely in
            ' DBChecklistGrupo.
            Return DBChecklistGrupo.ChecklistsGruposAResponder(CodUsuario, CodTipoEquipe, CodChecklistTipo, Trans)
        End Function
    End Class
End Namespace
