Imports SAPHPBO.Enumeradores

Namespace SuporteOperacoes.Decisao.Validacoes
    Partial Public Class RegrasDestino

        ''' <summary>
        ''' With UtilizarVagaZero on, a removal to a hospital in the vaga zero list of the call's kind
        ''' (transport or rescue), whose alert is on, asks whether it goes in vaga zero. Both answers
        ''' go on: EtapaSalvaDecisao stores it in Decisao.EmVagaZero.
        ''' </summary>
        Private Function AvaliaVagaZero() As RegraMensagemValidacao
            If _dados.Decisao.Decisao = eDecisoes.RemocaoNecessariaEPossivel AndAlso Not _dados.Respondido(eConfirmacoesDecisao.VagaZero) AndAlso _dados.Destino?.CodHospital IsNot Nothing Then
                If BOParametro.ExtraiValorBoolean(eParametros.UtilizarVagaZero, Nothing, Nothing).GetValueOrDefault(False) Then
                    Dim transporte As Boolean = _dados.MotivoChamado.GetValueOrDefault() = eMotivo.Transporte
                    Dim alerta As Boolean = BOParametro.ExtraiValorBoolean(If(transporte, eParametros.AlertaVagaZeroTransporte, eParametros.AlertaVagaZeroSocorro), Nothing, Nothing).GetValueOrDefault(False)
                    ' The list holds comma-separated hospital codes, as PCRTiposSocorro does.
                    Dim hospitais As String = BOParametro.ExtraiValorString(If(transporte, eParametros.VagaZeroHospitaisTransporte, eParametros.VagaZeroHospitaisSocorro), Nothing, Nothing)
                    If alerta AndAlso If(hospitais, "").Split(","c).Contains(CStr(_dados.Destino.CodHospital)) Then
                        Return New RegraMensagemValidacao With {
                            .Escopo = "Destino.CodHospital",
                            .CodigoConfirmacao = eConfirmacoesDecisao.VagaZero,
                            .TipoConfirmacao = eTipoConfirmacao.Opcao,
                            .Mensagem = "O encaminhamento é em vaga zero (sem vaga disponibilizada para o chamado)?"
                        }
                    End If
                End If
            End If

            Return Nothing
        End Function
    End Class
End Namespace
