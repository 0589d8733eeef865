Namespace SuporteOperacoes.Decisao.Validacoes

    Partial Public Class RegrasRetornoTransporte

        ''' <summary>
        ''' On a dependent-intercurrence call with a destination, a decision with a team asks whether
        ''' the return was made. A yes makes EtapaRetornoRealizado swap origin and destination and
        ''' set Ciclico 2, so a call already returned is not asked again.
        ''' </summary>
        Private Function AvaliaRetorno() As RegraMensagemValidacao
            If Not _dados.Respondido(eConfirmacoesDecisao.RetornoRealizado) AndAlso _dados.MotivoChamado = eMotivo.IntecorrenciaDependente Then
                If _dados.Decisao.CodEquipe.HasValue AndAlso _dados.Chamado.CodDestino.HasValue AndAlso _dados.Chamado.Ciclico.GetValueOrDefault() <> 2 Then
                    Return New RegraMensagemValidacao With {.Escopo = "Validacao", .CodigoConfirmacao = eConfirmacoesDecisao.RetornoRealizado, .TipoConfirmacao = eTipoConfirmacao.Opcao, .Mensagem = "Retorno do paciente à origem realizado?"}
                End If
            End If

            Return Nothing
        End Function

    End Class

End Namespace
