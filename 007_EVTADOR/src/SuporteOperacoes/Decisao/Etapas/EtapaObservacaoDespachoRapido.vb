Namespace SuporteOperacoes.Decisao.Etapas
   Public Class EtapaObservacaoDespachoRapido
      Implements IEtapaDecisao

      Public Property Ordem As Integer Implements IEtapaDecisao.Ordem

      Public Function Executa(registro As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IEtapaDecisao.Executa
         Try
            ' Only quick dispatch writes this note, and an unset flag counts as no. CodUsuario and
            ' Datahora must have values, or .Value throws. The note goes on the patient's call
            ' with type Sistema.
            If registro.Decisao.DespachoRapido.GetValueOrDefault(False) Then
               Dim obs As New BOObservacao
               obs.CodChamado = registro.Paciente.CodChamado
               obs.CodUsuario = registro.Decisao.CodUsuario.Value
               obs.Datahora = registro.Decisao.Datahora.Value
               obs.Obs = String.Format("Decisão de Intervenção Necessária e Possível com Despacho Rápido da equipe {0}", registro.Equipe.Nome)
               obs.TipoObservacao = eTipoObservacao.Sistema
               obs.Salva(registro.Transacao)
            End If
            Return Nothing
         Catch ex As Exception
            Call EventMsg(ex, EventLogEntryType.Error, eEventID.RegistroDecisao)
            Return {New RegraMensagemValidacao() With {.Escopo = "ObservacaoDespachoRapido", .Mensagem = ex.Message}}.ToList
         End Try
      End Function
   End Class
End Namespace
