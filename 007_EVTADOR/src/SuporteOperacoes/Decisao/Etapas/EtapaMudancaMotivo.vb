Namespace SuporteOperacoes.Decisao.Etapas
    Public Class EtapaMudancaMotivo
        Implements IEtapaDecisao

        Public Property Ordem As Integer Implements IEtapaDecisao.Ordem

        '-------------------------------------------------------------------
        Public Function Executa(registro As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IEtapaDecisao.Executa
            Try
                Dim codDestino As Integer? = Nothing
                ' Acts only when the requested reason differs from the one on the call.
                If BOMisc.Mudou(CType(registro.MotivoChamado, Integer?), registro.Chamado.Motivo) Then

                    ' A Motivo of Nothing makes remocao Nothing as well. The inner check needs a
                    ' value, so the old destination is considered for deletion only when the
                    ' current Motivo is Transporte.
                    Dim remocao As Boolean? = registro.Chamado.Motivo = eMotivo.Transporte
                    If Not remocao.HasValue OrElse remocao Then
                        If registro.Chamado.CodDestino.HasValue AndAlso remocao.HasValue Then
                            ' Fetches at most one decision code for that place. The destination is
                            ' kept if any decision uses it.
                            If BODecisao.CarregaArrayCod(New FiltroDecisao With {.CodLocal = registro.Chamado.CodDestino}, 1, registro.Transacao, eDatabases.Producao).Count = 0 Then
                                'Apaga o destino, visto que não existe nenhuma decisão vinculada ao mesmo
                                codDestino = registro.Chamado.CodDestino
                            End If
                        End If
                    End If

                    registro.Chamado.Motivo = registro.MotivoChamado
                    ' Only Transporte keeps a destination.
                    If registro.MotivoChamado <> eMotivo.Transporte Then
                        'Define que não tem destino
                        registro.Chamado.CodDestino = Nothing
                    End If
                    registro.Chamado.Salva(registro.Transacao)

                    ' Reloaded so that later steps see the saved state.
                    registro.Chamado.Carrega(registro.Chamado.CodChamado, registro.Transacao)

                    'Apaga o destino
                    If codDestino.HasValue Then
                        Dim oDestino As New BOLocal
                        If oDestino.Carrega(codDestino, registro.Transacao) Then
                            oDestino.Remove(registro.Transacao)
                        End If
                        ' Cleared on the work record too, so later steps do not refer to the
                        ' removed place.
                        registro.Destino = Nothing
                        registro.Decisao.CodHospitalDestino = Nothing
                    End If
                End If

                Return Nothing
            Catch ex As Exception
                BOUtil.EventMsg(ex, EventLogEntryType.Error, BOUtil.eEventID.RegistroDecisao)
                Return (New RegraMensagemValidacao() {New RegraMensagemValidacao With {.Escopo = "MudancaMotivo", .Mensagem = ex.Message}}).ToList
            End Try
        End Function
    End Class
End Namespace
