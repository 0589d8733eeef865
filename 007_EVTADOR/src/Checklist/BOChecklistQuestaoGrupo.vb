' Represents one checklist question placed in a checklist group at a position Ordem, with a
' Tstamp, and delegates reads and writes to DBChecklistQuestaoGrupo. ChecklistGrupo and
' ChecklistQuestao reload their cached objects from the integer keys whenever those objects are
' absent or disagree with the keys. Records can be found by their own key, by group and question
' (AK1), or by group and position (AK2). SalvaLista replaces a group's whole question list inside
' one CHK transaction: it removes the stored rows, reinserts the given items numbered from 1, and
' deactivates the group if it ends up without questions.
Imports EVTADOR.Checklist
Imports TeldeRex.ML

Namespace Checklist
Public Class BOChecklistQuestaoGrupo

#Region "Campos internos"

    Protected Friend _CodChecklistGrupo As Integer?
    Protected Friend _CodChecklistQuestaoGrupo As Integer?
    Protected Friend _CodChecklistQuestao As Integer?
    Protected Friend _refCodChecklistGrupo As BOChecklistGrupo
    Protected Friend _refCodChecklistQuestao As BOChecklistQuestao
    Protected Friend _Ordem As Integer?
    Protected Friend _Tstamp As Integer?

#End Region 'Campos internos

#Region "Propriedades públicas"

    Public Property CodChecklistGrupo As Integer?
        Get
            Return _CodChecklistGrupo
        End Get
        Set(ByVal value As Integer?)
            _CodChecklistGrupo = value
        End Set
    End Property

    Public Property CodChecklistQuestaoGrupo As Integer?
        Get
            Return _CodChecklistQuestaoGrupo
        End Get
        Set(ByVal value As Integer?)
            _CodChecklistQuestaoGrupo = value
        End Set
    End Property

    Public Property CodChecklistQuestao As Integer?
        Get
            Return _CodChecklistQuestao
        End Get
        Set(ByVal value As Integer?)
            _CodChecklistQuestao = value
        End Set
    End Property

    ''' <summary>
    ''' Reloads the cached group when there is no cache, no key, a cached object without a key, or a
    ''' key mismatch; otherwise it returns the cached instance untouched. With no key, an empty
    ''' group object is returned.
    ''' </summary>
    Public ReadOnly Property ChecklistGrupo As BOChecklistGrupo
        Get
            Dim CarregaObj As Boolean = False
            If _refCodChecklistGrupo Is Nothing Then
                _refCodChecklistGrupo = New BOChecklistGrupo
                CarregaObj = True
            End If
            If Not CarregaObj And Not _CodChecklistGrupo.HasValue Then
                CarregaObj = True
            End If
            If Not CarregaObj And Not _refCodChecklistGrupo.CodChecklistGrupo.HasValue Then
                CarregaObj = True
            End If
            If Not CarregaObj Then
                If _refCodChecklistGrupo.CodChecklistGrupo.Value <> _CodChecklistGrupo.Value Then
                    CarregaObj = True
                End If
            End If
            If CarregaObj Then
                If Not _CodChecklistGrupo.HasValue Then
                    _refCodChecklistGrupo = New BOChecklistGrupo
                Else
                    _refCodChecklistGrupo.Carrega(_CodChecklistGrupo.Value, Nothing)
                End If
            End If
            Return _refCodChecklistGrupo
        End Get
    End Property

    ''' <summary>
    ''' Applies the same reload rules to the question. Example: the cache holds question 4 and
    ''' _CodChecklistQuestao becomes 6, so Carrega(6) refills the cached instance.
    ''' </summary>
    Public ReadOnly Property ChecklistQuestao As BOChecklistQuestao
        Get
            Dim CarregaObj As Boolean = False
            If _refCodChecklistQuestao Is Nothing Then
                _refCodChecklistQuestao = New BOChecklistQuestao
                CarregaObj = True
            End If
            If Not CarregaObj And Not _CodChecklistQuestao.HasValue Then
                CarregaObj = True
            End If
            If Not CarregaObj And Not _refCodChecklistQuestao.CodChecklistQuestao.HasValue Then
                CarregaObj = True
            End If
            If Not CarregaObj Then
                If _refCodChecklistQuestao.CodChecklistQuestao.Value <> _CodChecklistQuestao.Value Then
                    CarregaObj = True
                End If
            End If
            If CarregaObj Then
                If Not _CodChecklistQuestao.HasValue Then
                    _refCodChecklistQuestao = New BOChecklistQuestao
                Else
                    _refCodChecklistQuestao.Carrega(_CodChecklistQuestao.Value, Nothing)
                End If
            End If
            Return _refCodChecklistQuestao
        End Get
    End Property

    Public Property Ordem As Integer?
        Get
            Return _Ordem
        End Get
        Set(ByVal value As Integer?)
            _Ordem = value
        End Set
    End Property

    Public Property Tstamp As Integer?
        Get
            Return _Tstamp
        End Get
        Set(ByVal value As Integer?)
            _Tstamp = value
        End Set
    End Property

#End Region 'Propriedades públicas

#Region "Métodos públicos"

#Region "Carrega"
    ''' <summary>
    ''' Fills this instance by its own key and returns the Boolean from
    ''' DBChecklistQuestaoGrupo.Carrega.
    ''' </summary>
    Public Function Carrega(ByVal CodChecklistQuestaoGrupo As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBChecklistQuestaoGrupo.Carrega(Me, CodChecklistQuestaoGrupo, Trans)
    End Function

    Public Function CarregaAK1(ByVal CodChecklistGrupo As Integer, ByVal CodChecklistQuestao As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return CBool(DBChecklistQuestaoGrupo.CarregaAK1(Me, CodChecklistGrupo, CodChecklistQuestao, Trans))
    End Function

    ''' <summary>
    ''' Looks the record up by group and position instead of its own key, converting the data
    ''' layer's result with CBool.
    ''' </summary>
    Public Function CarregaAK2(ByVal CodChecklistGrupo As Integer, ByVal Ordem As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return CBool(DBChecklistQuestaoGrupo.CarregaAK2(Me, CodChecklistGrupo, Ordem, Trans))
    End Function

    ''' <summary>
    ''' The AK1 and AK2 list loaders call their Excecao counterparts with Nothing as the exception
    ''' list.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroChecklistQuestaoGrupo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBChecklistQuestaoGrupo.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK2(ByVal oList As Object, ByVal Filtro As FiltroChecklistQuestaoGrupo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBChecklistQuestaoGrupo.CarregaListaAK2Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroChecklistQuestaoGrupo, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBChecklistQuestaoGrupo.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK2Excecao(ByVal oList As Object, ByVal Filtro As FiltroChecklistQuestaoGrupo, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBChecklistQuestaoGrupo.CarregaListaAK2Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistQuestaoGrupo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOChecklistQuestaoGrupo()
        Return DBChecklistQuestaoGrupo.CarregaArray(Filtro, nMaxReg, Trans)
    End Function
#End Region ' Carrega

#Region "Salva"
    ''' <summary>
    ''' Requires group, question and Ordem before handing off to the data layer; if one is missing,
    ''' it throws and nothing is written.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Not _CodChecklistGrupo.HasValue Then
            Throw New ApplicationException($"{Valor("frmChecklistQuestaoGruposColCodChecklistGrupo")}: Campo obrigatório não preenchido.")
        End If
        If Not _CodChecklistQuestao.HasValue Then
            Throw New ApplicationException($"{Valor("frmChecklistQuestaoGruposColCodChecklistQuestao")}: Campo obrigatório não preenchido.")
        End If
        If Not _Ordem.HasValue Then
            Throw New ApplicationException($"{Valor("frmChecklistQuestaoGruposColOrdem")}: Campo obrigatório não preenchido.")
        End If
        DBChecklistQuestaoGrupo.Salva(Me, Trans)
    End Sub

#End Region ' Salva

#Region "Remove"
    ''' <summary>
    ''' Needs both its own key and Tstamp. SalvaLista runs this check on every stored row it
    ''' removes, so a row that fails it aborts the whole transaction.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Not _CodChecklistQuestaoGrupo.HasValue Then
            Throw New ApplicationException($"Este {Valor("TabCHECKLIST_QUESTOES_GRUPOSSingular")} ainda não foi salvo no banco de dados para poder ser removido.")
        End If
        If Not _Tstamp.HasValue Then
            Throw New ApplicationException($"Este {Valor("TabCHECKLIST_QUESTOES_GRUPOSSingular")} ainda não foi salvo no banco de dados para poder ser removido.")
        End If
        DBChecklistQuestaoGrupo.Remove(Me, Trans)
    End Sub

#End Region ' Remove

    ''' <summary>
    ''' Changes the caller's items in place: each gets this group's key, a new Ordem and a cleared
    ''' own key. Every step uses one transaction, so an exception anywhere rolls back the removals
    ''' and the inserts together.
    ''' </summary>
    Public Shared Sub SalvaLista(codChecklistGrupo As Integer, questoesNoGrupo As List(Of BOChecklistQuestaoGrupo))
        Dim Trans As Object = Nothing
        Try
            Trans = DBControl.CriaTransacao(eDatabases.CHK)

            ' Olha...
            ' não gostei disso aqui não, mas vamos remover tudo e depois inserir de novo
            Dim antes = CarregaArray(New FiltroChecklistQuestaoGrupo With {.CodChecklistGrupo = codChecklistGrupo}, , Trans)
            For Each item In antes
                item.Remove(Trans)
            Next

            Dim ordem As Integer = 1
            ' Sorts items by their current Ordem, treating Nothing as 0, and numbers them
            ' consecutively. Example: Ordem values 5, Nothing and 2 sort as Nothing, 2, 5 and are
            ' saved as 1, 2 and 3.
            For Each item In questoesNoGrupo.OrderBy(Function(x) x.Ordem.GetValueOrDefault(0))
                ' Clears the own key so every item is saved as a new row after the removals above.
                item.CodChecklistQuestaoGrupo = Nothing
                item.Ordem = ordem
                item.CodChecklistGrupo = codChecklistGrupo
                ' An item without CodChecklistQuestao makes Salva throw here, which rolls back the
                ' whole list.
                item.Salva(Trans)
                ordem += 1
            Next

            ' Se for um grupo sem questões, desativo
            Dim grupo = New BOChecklistGrupo
            grupo.Carrega(codChecklistGrupo, Nothing)
            ' An empty input list leaves the group with no questions, so this branch sets Ativo to
            ' False and saves the group in the same transaction.
            If grupo.SemQuestoes(Trans) Then
                grupo.Ativo = False
                grupo.Salva(Trans)
            End If

            ' Passing True commits; this is reached only if every step above succeeded.
            DBControl.FinalizaTransacao(Trans, True)
        Catch ex As Exception
            ' Passing False ends the transaction without committing, and Throw rethrows the
            ' original exception with its stack.
            DBControl.FinalizaTransacao(Trans, False)
            Throw
        End Try
    End Sub

#End Region 'Métodos públicos

#Region "Métodos protegidos"

    ''' <summary>
    ''' Sets every field to Nothing, including Ordem, and drops the cached objects so they are
    ''' rebuilt from the keys on the next read.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodChecklistGrupo = Nothing
        _CodChecklistQuestaoGrupo = Nothing
        _CodChecklistQuestao = Nothing
        _Ordem = Nothing
        _refCodChecklistGrupo = Nothing
        _refCodChecklistQuestao = Nothing
        _Tstamp = Nothing
    End Sub

#End Region 'Métodos protegidos
End Class
End Namespace
