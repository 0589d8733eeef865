''' <summary>
''' Forwards silence requests, with Tempo defaulting to 15, to DBSolicitacaoSilencio and reads the
''' current value back from it.
''' </summary>
Public Class BOSolicitacaoSilencio
    Public Shared Sub SolicitarSilencio(Optional Tempo As Int32 = 15)
        DBSolicitacaoSilencio.SolicitarSilencio(Tempo)
    End Sub

    Public Shared Function SolicitacaoSilencio() As Int32
        Return DBSolicitacaoSilencio.SolicitacaoSilencio
    End Function

End Class
