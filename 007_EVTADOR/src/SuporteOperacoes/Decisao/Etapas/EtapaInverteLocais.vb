' A decision step for Transporte calls. When the decision has an incident location whose
' TipoConduta is CancelaMissao, it calls DesinvertendoOrigemDestino on the call, then saves and
' reloads the call inside the record's transaction.
Namespace SuporteOperacoes.Decisao.Etapas
    Public Class EtapaInverteLocais
        Implements IEtapaDecisao

        Public Property Ordem As Integer Implements IEtapaDecisao.Ordem

        '-------------------------------------------------------------------
        Public Function Executa(registro As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IEtapaDecisao.Executa
            Try
                ' Motivo.Value throws when Motivo has no value. The Catch turns that into a
                ' returned message instead of an exception.
                If registro.Chamado.Motivo.Value = eMotivo.Transporte Then
                    ' A missing TipoConduta counts as Normal, so only an explicit CancelaMissao triggers the swap.
                    If registro.Decisao.CodIncidenteLocal.HasValue AndAlso registro.IncidenteLocal.TipoConduta.GetValueOrDefault(eIncidenteLocais.Normal) = eIncidenteLocais.CancelaMissao Then
                        registro.Chamado.DesinvertendoOrigemDestino()
                        registro.Chamado.Salva(registro.Transacao)
                        ' Reloading after the save gives later steps the call as it was persisted,
                        ' not the in-memory copy that was changed.
                        registro.Chamado.Carrega(registro.Chamado.CodChamado, registro.Transacao)
                    End If
                End If
                Return Nothing
            Catch ex As Exception
                BOUtil.EventMsg(ex, EventLogEntryType.Error, BOUtil.eEventID.RegistroDecisao)
                ' The error is logged and also returned as a single message scoped to
                ' InverteLocais, which RegistraDecisao then weighs with SemMensagemCritica.
                Return (New RegraMensagemValidacao() {New RegraMensagemValidacao With {.Escopo = "InverteLocais", .Mensagem = ex.Message}}).ToList
            End Try
        End Function
    End Class
End Namespace
