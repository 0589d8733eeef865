' Records that a return trip has been made for calls whose motive is IntecorrenciaDependente, once
' the RetornoRealizado answer is true. The call's origin and destination are swapped, Ciclico is
' set to 2, and the call is saved and reloaded. Then both locations are marked Retornar =
' Realizado. The swap is saved first so the later location loads read the swapped codes.
Namespace SuporteOperacoes.Decisao.Etapas
   Public Class EtapaRetornoRealizado
      Implements IEtapaDecisao

      Public Property Ordem As Integer Implements IEtapaDecisao.Ordem

      Public Function Executa(registro As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IEtapaDecisao.Executa
         Try

            ' Motivo.Value throws if unset, and that becomes an error message; an unset
            ' confirmation answer counts as no.
            If registro.Chamado.Motivo.Value = eMotivo.IntecorrenciaDependente Then
               If registro.RespostaConfirmacao(eConfirmacoesDecisao.RetornoRealizado).GetValueOrDefault(False) Then
                  ' For example, origin 10 and destination 20 become origin 20 and destination 10.
                  ' CodDestino must already have a value.
                  Dim origem As Integer = registro.Chamado.CodDestino.Value
                  registro.Chamado.CodDestino = registro.Chamado.CodOrigem
                  registro.Chamado.CodOrigem = origem
                  registro.Chamado.Ciclico = 2
                  registro.Chamado.Salva(registro.Transacao)
                  registro.Chamado.Carrega(registro.Chamado.CodChamado, registro.Transacao, Nothing)

                  Dim destino As New BOLocal
                  ' The new destination is the old origin. It is loaded into a fresh BOLocal,
                  ' while registro.Origem is updated in place.
                  destino.Carrega(registro.Chamado.CodDestino, registro.Transacao, Nothing)
                  destino.Retornar = elocalRetorno.Realizado
                  destino.Salva(registro.Transacao, False)

                  registro.Origem.Carrega(registro.Chamado.CodOrigem, registro.Transacao, Nothing)
                  registro.Origem.Retornar = elocalRetorno.Realizado
                  registro.Origem.Salva(registro.Transacao, False)
                  ' The reload after saving leaves registro.Origem holding the stored state for
                  ' the steps that follow.
                  registro.Origem.Carrega(registro.Chamado.CodOrigem, registro.Transacao, Nothing)

               End If
            End If

            Return Nothing
         Catch ex As Exception
            Call EventMsg(ex, EventLogEntryType.Error, eEventID.RegistroDecisao)
            Return {New RegraMensagemValidacao() With {.Escopo = "RetornoRealizado", .Mensagem = ex.Message}}.ToList
         End Try
      End Function
   End Class
End Namespace
