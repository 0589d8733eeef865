Namespace SuporteOperacoes.Decisao.Etapas
   ''' <summary>
   ''' Decision step that passes the record's Decisao, Paciente, Chamado, Pactuacao and Transacao to
   ''' Torvilia.ControleEncaminhamento.AvaliaDecisao, and turns any failure into a single validation
   ''' message.
   ''' </summary>
   Public Class EtapaEncaminhamentoTorvilia
      Implements IEtapaDecisao

      Public Property Ordem As Integer Implements IEtapaDecisao.Ordem

      Public Function Executa(registro As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IEtapaDecisao.Executa
         Try
            ' Runs on every decision without a condition. Any exception is logged and returned
            ' under "EncaminhamentoTorvilia".
            Torvilia.ControleEncaminhamento.AvaliaDecisao(registro.Decisao, registro.Paciente, registro.Chamado, registro.Pactuacao, registro.Transacao)
            ' Success returns Nothing, not an empty list, so callers of Executa must treat Nothing
            ' as meaning no messages.
            Return Nothing
         Catch ex As Exception
            Call EventMsg(ex, EventLogEntryType.Error, eEventID.RegistroDecisao)
            Return {New RegraMensagemValidacao() With {.Escopo = "EncaminhamentoTorvilia", .Mensagem = ex.Message}}.ToList
         End Try
      End Function
   End Class
End Namespace
