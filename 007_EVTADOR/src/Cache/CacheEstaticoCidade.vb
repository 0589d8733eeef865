' Keeps BOCidade objects in memory, keyed by CodCidade, filled at construction and again on each
' Renova. One lock guards reload and lookup, so readers never see a half-filled dictionary; an
' unknown code returns Nothing.
Imports SAPHPBO

Namespace Cache
Public Class CacheEstaticoCidade
  Private objLock As New Object
  Private _cidades As New Dictionary(Of Integer, BOCidade)
  
  Public Sub New()
    Renova()
  End Sub

  Public Sub Renova()
    SyncLock objLock
      Me._cidades.Clear()
      Dim cidades As BOCidade() = BOCidade.CarregaArray(New FiltroCidade)

      For Each cidade As BOCidade In cidades 
        ' Add throws on a repeated code and .Value on an empty one.
        Me._cidades.Add(cidade.CodCidade.Value, cidade)
      Next
    End SyncLock
  End Sub
  
  Default Public ReadOnly Property Cidade(CodCidade As Integer) As BOCidade 
    Get
      SyncLock objLock
        If Me._cidades.ContainsKey(CodCidade) Then
          Return Me._cidades(CodCidade)

        Else
          Return Nothing
        End If
      End SyncLock
    End Get
  End Property
End Class
End Namespace
