' Saves each prescription descriptor against the current decision in the shared transaction. If
' the team has a non-empty GPSId, it also registers a new-prescription notice for the call and
' patient. A Nothing or empty list skips everything, including the notice.
Namespace SuporteOperacoes.Decisao.Etapas
   Public Class EtapaSalvaPrescricoes
      Implements IEtapaDecisao
      Public Property Ordem As Integer Implements IEtapaDecisao.Ordem

      Public Function Executa(registro As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IEtapaDecisao.Executa
         Try
            ' With a Nothing list, ?.Count gives Nothing, the comparison yields Nothing, and If
            ' treats that as False.
            If registro.Prescricoes?.Count > 0 Then
               For Each prescr As PrescricaoProcedimentoDescritor In registro.Prescricoes
                  prescr.Salva(registro.Decisao, registro.Transacao)
               Next
               If Not String.IsNullOrEmpty(registro.Equipe.GPSId) Then
                  ' The notice runs once, after all descriptors are saved. CodChamado.Value and
                  ' CodPaciente.Value throw if unset, and that becomes an error message.
                  BOPrescricoesNovas.NovaPrecricao(registro.Chamado.CodChamado.Value, registro.Decisao.CodPaciente.Value, registro.Transacao)
               End If
            End If
            Return Nothing
         Catch ex As Exception
            Call EventMsg(ex, EventLogEntryType.Error, eEventID.RegistroDecisao)
            Return {New RegraMensagemValidacao() With {.Escopo = "SalvaPrescricoes", .Mensagem = ex.Message}}.ToList
         End Try
      End Function
   End Class
End Namespace
