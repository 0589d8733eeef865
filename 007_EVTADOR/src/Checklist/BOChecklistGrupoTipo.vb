Imports TeldeRex

Namespace Checklist
    ''' <summary>
    ''' Links a checklist group to a checklist type and gives the group its position (Ordem) within
    ''' that type.
    ''' </summary>
    Public Class BOChecklistGrupoTipo
        Protected Friend _CodChecklistGrupo As Integer?
        Protected Friend _CodChecklistGrupoTipo As Integer?
        Protected Friend _CodChecklistTipo As Integer?
        Protected Friend _refCodChecklistGrupo As EVTADOR.Checklist.BOChecklistGrupo
        Protected Friend _refCodChecklistTipo As EVTADOR.Checklist.BOChecklistTipo
        Protected Friend _Ordem As Integer?
        Protected Friend _Tstamp As Integer?


        Public Property CodChecklistGrupo() As Integer?
            Get
                Return _CodChecklistGrupo
            End Get
            Set(value As Integer?)
                _CodChecklistGrupo = value
            End Set
        End Property

        Public Property CodChecklistGrupoTipo() As Integer?
            Get
                Return _CodChecklistGrupoTipo
            End Get
            Set(value As Integer?)
                _CodChecklistGrupoTipo = value
            End Set
        End Property

        Public Property CodChecklistTipo() As Integer?
            Get
                Return _CodChecklistTipo
            End Get
            Set(value As Integer?)
                _CodChecklistTipo = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the group for CodChecklistGrupo, reusing the cached object unless it is missing,
        ''' has no key, or has a different key. With no CodChecklistGrupo it returns a new empty
        ''' object, never Nothing.
        ''' </summary>
        Public ReadOnly Property ChecklistGrupo() As BOChecklistGrupo
            Get
                Dim bCarrega As Boolean = False

                If _refCodChecklistGrupo Is Nothing Then
                    _refCodChecklistGrupo = New BOChecklistGrupo
                    bCarrega = True
                End If

                If Not bCarrega And Not _CodChecklistGrupo.HasValue Then
                    bCarrega = True
                End If

                If Not bCarrega And Not _refCodChecklistGrupo.CodChecklistGrupo.HasValue Then
                    bCarrega = True
                End If

                If Not bCarrega Then
                    ' Both values are known to be present here, because the earlier checks set
                    ' bCarrega whenever either key is missing.
                    If _refCodChecklistGrupo.CodChecklistGrupo.Value <> _CodChecklistGrupo.Value Then
                        bCarrega = True
                    End If
                End If

                If bCarrega Then
                    If Not _CodChecklistGrupo.HasValue Then
                        _refCodChecklistGrupo = New BOChecklistGrupo
                    Else
                        _refCodChecklistGrupo.Carrega(_CodChecklistGrupo.Value)
                    End If
                End If

                Return _refCodChecklistGrupo
            End Get
        End Property

        ''' <summary>
        ''' Follows the same reuse-or-reload rule as ChecklistGrupo, keyed by CodChecklistTipo.
        ''' </summary>
        Public ReadOnly Property ChecklistTipo() As BOChecklistTipo
            Get
                Dim bCarrega As Boolean = False

                If _refCodChecklistTipo Is Nothing Then
                    _refCodChecklistTipo = New BOChecklistTipo
                    bCarrega = True
                End If

                If Not bCarrega And Not _CodChecklistTipo.HasValue Then
                    bCarrega = True
                End If

                If Not bCarrega And Not _refCodChecklistTipo.CodChecklistTipo.HasValue Then
                    bCarrega = True
                End If

                If Not bCarrega Then
                    If _refCodChecklistTipo.CodChecklistTipo.Value <> _CodChecklistTipo.Value Then
                        bCarrega = True
                    End If
                End If

                If bCarrega Then
                    If Not _CodChecklistTipo.HasValue Then
                        _refCodChecklistTipo = New BOChecklistTipo
                    Else
                        _refCodChecklistTipo.Carrega(_CodChecklistTipo.Value, Nothing)
                    End If
                End If

                Return _refCodChecklistTipo
            End Get
        End Property

        Public Property Ordem() As Integer?
            Get
                Return _Ordem
            End Get
            Set(value As Integer?)
                _Ordem = value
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
        '''     Rotina que limpa as propriedades do objeto.
        ''' </summary>
        Protected Sub ZeraObjeto()
            _CodChecklistGrupo = Nothing
            _CodChecklistGrupoTipo = Nothing
            _CodChecklistTipo = Nothing
            _Ordem = Nothing
            _refCodChecklistGrupo = Nothing
            _refCodChecklistTipo = Nothing
            _Tstamp = Nothing
        End Sub

        ''' <summary>
        '''     Rotina para carregamento do objeto.
        ''' </summary>
        Public Function Carrega(
                              ByVal CodChecklistGrupoTipo As Integer,
                              Optional ByVal Trans As Object = Nothing) As Boolean

            Return DBChecklistGrupoTipo.Carrega(Me, CodChecklistGrupoTipo, Trans)

        End Function

        ''' <summary>
        '''     Procura por Checklist Grupo Tipo a partir de AK1EXTCHK_GRUPOS_TIPOS.
        ''' </summary>
        Public Function CarregaAK1(
                              ByVal CodChecklistGrupo As Integer,
                              ByVal CodChecklistTipo As Integer,
                              Optional ByVal Trans As Object = Nothing) As Boolean

            Return DBChecklistGrupoTipo.CarregaAK1(Me, CodChecklistGrupo, CodChecklistTipo, Trans)

        End Function

        ''' <summary>
        '''     Procura por Checklist Grupo Tipo a partir de AK2EXTCHK_GRUPOS_TIPOS.
        ''' </summary>
        Public Function CarregaAK2(
                              ByVal CodChecklistTipo As Integer,
                              ByVal Ordem As Integer,
                              Optional ByVal Trans As Object = Nothing) As Boolean

            Return DBChecklistGrupoTipo.CarregaAK2(Me, CodChecklistTipo, Ordem, Trans)

        End Function

        ''' <summary>
        '''     Carrega uma lista com todos os Checklist Grupo Tipo no banco de dados que são
        '''     compatíveis com o conteúdo de um objeto filtro deste tipo.
        ''' </summary>
        Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroChecklistGrupoTipo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)

            DBChecklistGrupoTipo.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)

        End Sub

        ''' <summary>
        '''     Carrega uma lista com todos os Checklist Grupo Tipo no banco de dados que são
        '''     compatíveis com o conteúdo de um objeto filtro deste tipo.
        ''' </summary>
        Public Shared Sub CarregaListaAK2(ByVal oList As Object, ByVal Filtro As FiltroChecklistGrupoTipo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)

            DBChecklistGrupoTipo.CarregaListaAK2Excecao(oList, Filtro, Nothing, nMaxReg, Trans)

        End Sub

        ''' <summary>
        '''     Carrega uma lista com todos os Checklist Grupo Tipo no banco de dados que são
        '''     compatíveis com o conteúdo de um objeto filtro deste tipo,
        '''     exceto se estiver presente em uma lista de exceção.
        ''' </summary>
        Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object,
                                          ByVal Filtro As FiltroChecklistGrupoTipo,
                                          ByVal oExceptionList As Object,
                                          Optional ByVal nMaxReg As Integer = 0,
                                          Optional ByVal Trans As Object = Nothing)

            DBChecklistGrupoTipo.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)

        End Sub

        ''' <summary>
        '''     Carrega uma lista com todos os Checklist Grupo Tipo no banco de dados que são
        '''     compatíveis com o conteúdo de um objeto filtro deste tipo,
        '''     exceto se estiver presente em uma lista de exceção.
        ''' </summary>
        Public Shared Sub CarregaListaAK2Excecao(ByVal oList As Object,
                                          ByVal Filtro As FiltroChecklistGrupoTipo,
                                          ByVal oExceptionList As Object,
                                          Optional ByVal nMaxReg As Integer = 0,
                                          Optional ByVal Trans As Object = Nothing)

            DBChecklistGrupoTipo.CarregaListaAK2Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)

        End Sub


        ''' <summary>
        '''     Carrega um array de tipo BOChecklistGrupoTipo com todos os Checklist Grupo Tipo 
        '''     no banco de dados que são compatíveis com um objeto do tipo FiltroChecklistGrupoTipo.
        ''' </summary>
        Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistGrupoTipo,
                                     Optional ByVal nMaxReg As Integer = 0,
                                     Optional ByVal Trans As Object = Nothing) As BOChecklistGrupoTipo()

            Return DBChecklistGrupoTipo.CarregaArray(Filtro, nMaxReg, Trans)

        End Function

        ''' <summary>
        '''     Rotina para salvar o estado atual do objeto no banco de dados.
        ''' </summary>
        Public Sub Salva(Optional ByVal Trans As Object = Nothing)


            ' CodChecklistGrupoTipo is not required, so an object without its own key can still be
            ' saved; SalvaLista depends on this after clearing the key.
            If Not _CodChecklistGrupo.HasValue Then
                Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistGrupoTiposColCodChecklistGrupo")))
            End If

            If Not _CodChecklistTipo.HasValue Then
                Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistGrupoTiposColCodChecklistTipo")))
            End If

            If Not _Ordem.HasValue Then
                Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistGrupoTiposColOrdem")))
            End If


            DBChecklistGrupoTipo.Salva(Me, Trans)

        End Sub


        ''' <summary>
        '''     Rotina para remover o objeto do banco de dados.
        ''' </summary>
        Public Sub Remove(Optional ByVal Trans As Object = Nothing)
            ' Both the key and Tstamp must be present; an object missing either is treated as
            ' never saved.
            If Not _CodChecklistGrupoTipo.HasValue Then
                Throw New ApplicationException(String.Format("Este {0} ainda não foi salvo no banco de dados para poder ser removido.", ML.Valor("TabCHECKLIST_GRUPOS_TIPOSSingular")))
            End If
            If Not _Tstamp.HasValue Then
                Throw New ApplicationException(String.Format("Este {0} ainda não foi salvo no banco de dados para poder ser removido.", ML.Valor("TabCHECKLIST_GRUPOS_TIPOSSingular")))
            End If

            DBChecklistGrupoTipo.Remove(Me, Trans)

        End Sub


        ''' <summary>
        ''' Salva a lista de grupos dados para o tipo
        ''' </summary>
        Public Shared Sub SalvaLista(codChecklistTipo As Integer, gruposNoTipo As List(Of BOChecklistGrupoTipo))
            Dim trans As Object = Nothing
            Dim ordem As Integer
            Dim lst As BOChecklistGrupoTipo()
            Try
                trans = DBControl.CriaTransacao(eDatabases.CHK)
                'Remove todos atuais
                lst = CarregaArray(New FiltroChecklistGrupoTipo With {.CodChecklistTipo = codChecklistTipo}, , trans)
                For Each chk As BOChecklistGrupoTipo In lst
                    chk.Remove(trans)
                Next
                'Inclui os que devem ser incluídos
                ordem = 1
                ' Items are sorted by their incoming Ordem, with a missing Ordem counted as 0 so
                ' it sorts first. For example, Ordem values 5, Nothing and 2 become 3, 1 and 2.
                ' Gaps and repeats in the input do not survive the renumbering.
                For Each chkg As BOChecklistGrupoTipo In (From x As BOChecklistGrupoTipo In gruposNoTipo Order By x.Ordem.GetValueOrDefault(0))
                    ' The caller's objects are changed in place: the key is cleared, and Ordem and
                    ' CodChecklistTipo are overwritten. Objects loaded earlier, whose rows were
                    ' just removed, are therefore saved as new records.
                    chkg.CodChecklistGrupoTipo = Nothing
                    chkg.Ordem = ordem
                    chkg.CodChecklistTipo = codChecklistTipo
                    chkg.Salva(trans)
                    ordem += 1
                Next

                DBControl.FinalizaTransacao(trans, True)
            Catch ex As Exception
                DBControl.FinalizaTransacao(trans, False)
                Throw
            End Try

        End Sub
    End Class
End Namespace
