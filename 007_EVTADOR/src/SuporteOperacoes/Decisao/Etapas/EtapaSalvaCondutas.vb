' Links the chosen conducts to the decision by saving one BODecisaoConduta per code in
' registro.Condutas, inside the shared transaction. A Nothing list saves nothing. If a save fails
' partway, the rows already saved stay in the transaction and one SalvaCondutas message is
' returned.
Namespace SuporteOperacoes.Decisao.Etapas
   Public Class EtapaSalvaCondutas
      Implements IEtapaDecisao
      Public Property Ordem As Integer Implements IEtapaDecisao.Ordem

      Public Function Executa(registro As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IEtapaDecisao.Executa
         Try
            If registro.Condutas IsNot Nothing Then
               For Each ct As Integer In registro.Condutas
                  Dim dcond As New BODecisaoConduta
                  dcond.CodConduta = ct
                  ' Each row takes CodDecisao as it stands when this step runs.
                  dcond.CodDecisao = registro.Decisao.CodDecisao
                  dcond.Salva(registro.Transacao)
               Next
            End If
            Return Nothing
         Catch ex As Exception
            Call EventMsg(ex, EventLogEntryType.Error, eEventID.RegistroDecisao)
            Return {New RegraMensagemValidacao() With {.Escopo = "SalvaCondutas", .Mensagem = ex.Message}}.ToList
         End Try
      End Function
   End Class
End Namespace
