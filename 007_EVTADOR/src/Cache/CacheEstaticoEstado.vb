' Keeps an in-memory map of BOEstado records keyed by CodEstado, loaded on construction and
' reloaded by Renova; one lock guards both the indexer reads and the reloads.
Namespace Cache
    Public Class CacheEstaticoEstado

        Private objLock As New Object()

        Private _estados As New Dictionary(Of Integer, BOEstado)()

        Public Sub New()
            Renova()
        End Sub

        Default Public ReadOnly Property Estado(ByVal CodEstado As Integer) As BOEstado
            Get
                SyncLock objLock
                    If _estados.ContainsKey(CodEstado) Then
                        Return _estados(CodEstado)
                    Else
                        Return Nothing
                    End If
                End SyncLock
            End Get
        End Property

        Public Sub Renova()
            ' Clear and refill run under the same lock as reads, so a reader never sees a
            ' half-filled map; if loading throws after Clear, the map stays empty.
            SyncLock objLock
                _estados.Clear()

                Dim Estados = BOEstado.CarregaArray(New FiltroEstado(), 0, Nothing)
                ' Preenchendo a coleção
                For Each oEstado In Estados
                    _estados.Add(oEstado.CodEstado.Value, oEstado)
                Next
            End SyncLock
        End Sub
    End Class
End Namespace
