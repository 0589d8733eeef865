' Finishes an outpatient-type patient, but only when the decision has a team and that team's type
' is flagged Ambulatorial. If the flag is unset, it counts as not ambulatory and nothing happens.
' BOChamado first reports whether teams are still linked to the call. If they are, its text is
' returned as information and the patient is left open. Otherwise the patient is finalized in the
' transaction.
Namespace SuporteOperacoes.Decisao.Etapas
   Public Class EtapaPacienteAmbulatorial
      Implements IEtapaDecisao

      Public Property Ordem As Integer Implements IEtapaDecisao.Ordem

      Public Function Executa(registro As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IEtapaDecisao.Executa
         Try

            If registro.Decisao.CodEquipe.HasValue Then
               If registro.Equipe.TipoEquipe.Ambulatorial.GetValueOrDefault(False) Then
                  ' CodChamado.Value, and CodUsuario.Value below, throw when unset; the Catch
                  ' turns either into an error message.
                  Dim ret As KeyValuePair(Of Boolean, String) = BOChamado.VerificaEquipesVinculadaAoChamado(registro.Chamado.CodChamado.Value, registro.Transacao)
                  If ret.Key Then
                     Return {New RegraMensagemValidacao() With {.Escopo = "PacienteAmbulatorial", .Mensagem = ret.Value, .TipoConfirmacao = eTipoConfirmacao.Informacao}}.ToList
                  Else
                     BODecisao.FinalizaPaciente(registro.Decisao, registro.Decisao.CodUsuario.Value, registro.Chamado.CodChamado.Value, registro.Transacao)
                  End If
               End If
            End If
            Return Nothing
         Catch ex As Exception
            Call EventMsg(ex, EventLogEntryType.Error, eEventID.RegistroDecisao)
            Return {New RegraMensagemValidacao() With {.Escopo = "PacienteAmbulatorial", .Mensagem = ex.Message}}.ToList
         End Try
      End Function
   End Class
End Namespace
