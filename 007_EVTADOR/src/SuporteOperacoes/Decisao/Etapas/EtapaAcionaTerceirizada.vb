' Opens a call with an outsourced provider when a first decision answered yes sends a team tied to
' that provider, and turns the provider's reply into a message. It creates a call only when no
' outsourced call exists yet for this call in the transaction, and it goes through
' registro.OperacoesTerceirizadas. A provider error that comes back without an external call
' number becomes an exception, which is logged and returned as an error message. An error that
' does carry a number, or a success, becomes an informational message. Returning Nothing means the
' step has nothing to report.
Namespace SuporteOperacoes.Decisao.Etapas
   Public Class EtapaAcionaTerceirizada
      Implements IEtapaDecisao

      Public Property Ordem As Integer Implements IEtapaDecisao.Ordem

      Public Function Executa(registro As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IEtapaDecisao.Executa
         Try
            ' If the decision answer is unset, Decisao.Value throws, and the Catch below turns
            ' that into an error message.
            If registro.Decisao.TipoDecisao = eTipoDecisao.Primeira AndAlso registro.Decisao.Decisao.Value = eSimNao.SIM Then
               Dim eqterc As New BOEquipeTerceirizada
               ' The team is read from the production database with no transaction, outside
               ' registro.Transacao.
               If eqterc.CarregaAK1(registro.Decisao.CodEquipe, Nothing, eDatabases.Producao) Then
                  Dim chamadoTerc As New BOChamadoTerceirizada
                  ' An outsourced call already recorded for this CodChamado skips creation, so
                  ' running the step again does not open a second one.
                  If Not chamadoTerc.CarregaAK1(registro.Chamado.CodChamado, registro.Transacao) Then
                     Dim criar As BOTerceirizadaRespostaCriaChamado = registro.OperacoesTerceirizadas.CriaChamadoTerceirizada(registro.Decisao.CodUsuario, eqterc.CodTerceirizada, registro.Chamado.CodChamado, registro.Decisao.CodDecisao, registro.Transacao)
                     Dim resultadoAcao As String = String.Empty
                     If criar IsNot Nothing Then
                        If criar.Erro IsNot Nothing Then
                           ' For example, Codigo 500 with Mensagem "x" gives "Resposta de
                           ' <provider name>:", a new line, then "(500)x". When there is no
                           ' Codigo, only the Mensagem is used.
                           Dim msg As String = If(criar.Erro.Codigo IsNot Nothing, String.Format("Resposta de {0}:{1}({2}){3}", eqterc.Terceirizada.Nome, vbNewLine, criar.Erro.Codigo.ToString, criar.Erro.Mensagem), criar.Erro.Mensagem)
                           If criar.CodChamadoExt Is Nothing Then
                              ' The exception is thrown so the Catch logs it and returns the text
                              ' with no TipoConfirmacao.
                              Throw New ApplicationException(msg)
                           Else
                              resultadoAcao = msg
                           End If
                        ElseIf criar.CodChamadoExt IsNot Nothing Then
                           ' An external number of 0 leaves the result empty, so no message is
                           ' returned.
                           If criar.CodChamadoExt = 0 Then
                              resultadoAcao = String.Empty
                           Else
                              resultadoAcao = String.Format("Chamado encaminhado para {0} com sucesso. {1}Número do chamado externo: {2}", eqterc.Terceirizada.Nome, vbNewLine, criar.CodChamadoExt.ToString)
                           End If
                        End If
                     End If
                     ' A Nothing response, a zero number or a blank error message all leave this
                     ' empty, and the step returns Nothing.
                     If Not String.IsNullOrWhiteSpace(resultadoAcao) Then
                        Return {New RegraMensagemValidacao() With {.Escopo = "AcionaTerceirizada", .Mensagem = resultadoAcao, .TipoConfirmacao = eTipoConfirmacao.Informacao}}.ToList
                     End If
                  End If
               End If
            End If
            Return Nothing
         Catch ex As Exception
            Call EventMsg(ex, EventLogEntryType.Error, eEventID.RegistroDecisao)
            Return {New RegraMensagemValidacao() With {.Escopo = "AcionaTerceirizada", .Mensagem = ex.Message}}.ToList
         End Try
      End Function
   End Class
End Namespace
