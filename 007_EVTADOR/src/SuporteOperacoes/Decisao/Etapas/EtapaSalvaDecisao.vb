' Completes and saves the decision inside the shared transaction. The decision's location is taken
' from the destination when it has a location code, otherwise from the origin. It then applies the
' answered zero-vacancy and team-without-means confirmations and fills the PCR flag, timestamp,
' text and elapsed time. Finally it saves and reloads the decision, and any error is logged and
' returned as a SalvaDecisao message.
Namespace SuporteOperacoes.Decisao.Etapas

    Public Class EtapaSalvaDecisao
        Implements IEtapaDecisao

        Private _Ordem As Integer

        Public Property Ordem As Integer Implements IEtapaDecisao.Ordem
            Get
                Return _Ordem
            End Get
            Set(value As Integer)
                _Ordem = value
            End Set
        End Property

        Public Function Executa(registro As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IEtapaDecisao.Executa
            Try

                With registro.Decisao
                    If registro.Destino IsNot Nothing AndAlso registro.Destino.CodLocal.HasValue Then
                        .CodLocal = registro.Destino.CodLocal
                        ' The hospital code is copied only when present; otherwise
                        ' CodHospitalDestino keeps whatever it already held.
                        If registro.Destino.CodHospital.HasValue Then
                            registro.Decisao.CodHospitalDestino = registro.Destino.CodHospital
                        End If
                    Else
                        ' Origem must carry a CodLocal here. Calling .Value on an empty nullable
                        ' throws, and the Catch below turns that into a SalvaDecisao message.
                        .CodLocal = registro.Origem.CodLocal.Value
                    End If

                    ' An unanswered confirmation leaves EmVagaZero untouched.
                    If registro.Respondido(eConfirmacoesDecisao.VagaZero) Then
                        registro.Decisao.EmVagaZero = registro.RespostaConfirmacao(eConfirmacoesDecisao.VagaZero)
                    End If

                    If registro.Respondido(eConfirmacoesDecisao.EquipeSelecionadaSemMeios) Then
                        ' Answering yes clears both the team and the dispatch code; answering no
                        ' keeps them.
                        If registro.RespostaConfirmacao(eConfirmacoesDecisao.EquipeSelecionadaSemMeios) Then
                            registro.Decisao.CodEquipe = Nothing
                            registro.Decisao.CodigoAcionamento = Nothing
                        End If
                    End If

                    .AtivarSaphPCR = PCR.BOPCR.VerificaPCR(registro.Decisao, registro.Transacao)
                    .Datahora = registro.Agora
                    .TextoTsCid10 = .GeraTextoTsCid10
                    ' This must follow the Datahora assignment above and needs DatahoraInicio set.
                    ' For example, a start of 10:00:00 and Agora of 10:02:30 gives 150 seconds.
                    .TempoDecisao = CType(.Datahora.Value.Subtract(.DatahoraInicio.Value).TotalSeconds, Single)
                    .Salva(registro.Transacao)
                    ' Reloading by CodDecisao after the save keeps registro.Decisao in line with
                    ' the stored values.
                    .Carrega(registro.Decisao.CodDecisao, registro.Transacao)
                End With

                Return Nothing

            Catch ex As Exception
                BOUtil.EventMsg(ex, EventLogEntryType.Error, BOUtil.eEventID.RegistroDecisao)

                Return New List(Of RegraMensagemValidacao) From {
                    New RegraMensagemValidacao With {.Escopo = "SalvaDecisao", .Mensagem = ex.Message}
                }

            End Try
        End Function

    End Class
End Namespace
