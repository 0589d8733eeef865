''' <summary>
''' Keeps one shared, process-wide map from team code to that team's latest BOMonitorEquipeDetalhes,
''' with a single lock object guarding every read and write. AtualizaSituacaoEquipe inserts or
''' replaces entries, the Busca methods copy values out under the lock, and LimpaCache swaps in an
''' empty dictionary.
''' </summary>
Public Class BOMonitorEquipeCache

    Private Shared _Equipes As New System.Collections.Generic.Dictionary(Of Integer, BOMonitorEquipeDetalhes)
    Private Shared SyncObj As New Object

    Public Shared Sub LimpaCache()
        SyncLock SyncObj
            _Equipes = New System.Collections.Generic.Dictionary(Of Integer, BOMonitorEquipeDetalhes)
        End SyncLock
    End Sub

    Public Shared Function BuscaTodasEquipes() As BOMonitorEquipe()
        Dim list As New ArrayList
        SyncLock SyncObj
            ' Values are stored as BOMonitorEquipeDetalhes, so this array holds those same objects
            ' typed as their BOMonitorEquipe base.
            For Each i As BOMonitorEquipe In _Equipes.Values
                list.Add(i)
            Next
        End SyncLock

        Return list.ToArray(GetType(BOMonitorEquipe))
    End Function

    Public Shared Function BuscaDetalhesTodasEquipes() As BOMonitorEquipeDetalhes()
        Dim list As New ArrayList
        SyncLock SyncObj
            For Each i As BOMonitorEquipeDetalhes In _Equipes.Values
                list.Add(i)
            Next
        End SyncLock
        Return list.ToArray(GetType(BOMonitorEquipeDetalhes))
    End Function

    Public Shared Function BuscaSituacaoEquipe(ByVal CodEquipe As Integer) As BOMonitorEquipeDetalhes
        Dim situacao As BOMonitorEquipeDetalhes = Nothing

        SyncLock SyncObj
            If _Equipes.ContainsKey(CodEquipe) Then
                situacao = _Equipes.Item(CodEquipe)
            End If
        End SyncLock

        ' An unknown code yields a new placeholder with no Horario that is not stored; it stays
        ' uncached until passed to AtualizaSituacaoEquipe.
        If situacao Is Nothing Then
            situacao = New BOMonitorEquipeDetalhes With {.CodEquipe = CodEquipe, .Horario = Nothing}
        End If

        Return situacao
    End Function

    Public Shared Sub AtualizaSituacaoEquipe(ByVal situacao As BOMonitorEquipeDetalhes)
        SyncLock SyncObj
            If _Equipes.ContainsKey(situacao.CodEquipe) Then
                _Equipes(situacao.CodEquipe) = situacao
            Else
                _Equipes.Add(situacao.CodEquipe, situacao)
            End If
        End SyncLock
    End Sub


End Class
