' Keeps BOServicoApoio objects in memory, keyed by CodServico, filled at construction and again on
' each Renova. One lock guards reload and lookup, so readers never see a half-filled dictionary;
' an unknown code returns Nothing.
Imports SAPHPBO

Namespace Cache
Public Class CacheEstaticoServico
  Private objLock As New Object
  Private _servicos As New Dictionary(Of Integer, BOServicoApoio)

  Public Sub New()
    Renova()
  End Sub
  
  Public Sub Renova()
    SyncLock objLock
      Me._servicos.Clear()
      Dim servicos As BOServicoApoio() = BOServicoApoio.CarregaArray(New FiltroServicoApoio)

      For Each servico As BOServicoApoio In servicos
        ' Add throws on a repeated code and .Value on an empty one.
        Me._servicos.Add(servico.CodServico.Value, servico)
      Next
    End SyncLock
  End Sub
  
  Default Public ReadOnly Property Servico(CodServico As Integer) As BOServicoApoio
    Get
      SyncLock objLock
        If Me._servicos.ContainsKey(CodServico) Then
          Return Me._servicos(CodServico)
        Else
          Return Nothing
        End If
      End SyncLock
    End Get
  End Property
End Class
End Namespace
