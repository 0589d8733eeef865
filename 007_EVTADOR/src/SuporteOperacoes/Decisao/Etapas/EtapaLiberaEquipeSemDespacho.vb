' Frees the decision's team, but only after the user has answered the DecisaoSemDespacho
' confirmation. If the patient has an earlier decision, that decision's team is moved onto this
' decision. A decision that already has a key is saved and then reloaded. registro's team is
' reloaded whether or not the decision was saved. Any failure is logged and comes back as one
' LiberaEquipeSemDespacho message.
Namespace SuporteOperacoes.Decisao.Etapas
   Public Class EtapaLiberaEquipeSemDespacho
      Implements IEtapaDecisao

      Public Property Ordem As Integer Implements IEtapaDecisao.Ordem

      Public Function Executa(registro As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IEtapaDecisao.Executa
         Try

            If registro.Respondido(eConfirmacoesDecisao.DecisaoSemDespacho) Then
               BOEquipe.LiberaEquipe(registro.Decisao.CodEquipe, registro.Decisao.CodUsuario, registro.Transacao)
               If registro.DecisaoAnteriorPaciente() IsNot Nothing Then
                  registro.Decisao.CodEquipe = registro.DecisaoAnteriorPaciente().CodEquipe
                  ' Without a CodDecisao, the new team is only set in memory by this step.
                  If registro.Decisao.CodDecisao.HasValue Then
                     registro.Decisao.Salva(registro.Transacao)
                     registro.Decisao.Carrega(registro.Decisao.CodDecisao, registro.Transacao, Nothing)
                  End If
                  ' CarregaEquipe runs after CodEquipe has been reassigned, so it follows the
                  ' earlier decision's team.
                  registro.CarregaEquipe()
               End If
            End If

            Return Nothing
         Catch ex As Exception
            Call EventMsg(ex, EventLogEntryType.Error, eEventID.RegistroDecisao)
            Return {New RegraMensagemValidacao() With {.Escopo = "LiberaEquipeSemDespacho", .Mensagem = ex.Message}}.ToList
         End Try
      End Function
   End Class
End Namespace
