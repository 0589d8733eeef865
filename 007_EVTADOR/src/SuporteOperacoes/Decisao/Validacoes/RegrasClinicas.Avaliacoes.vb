Imports SAPHPBO.Enumeradores

Namespace SuporteOperacoes.Decisao.Validacoes
Partial Public Class RegrasPrescricoes

    ''' <summary>
    ''' Prescriptions go to the decision's team (EtapaSalvaPrescricoes reads its GPSId), so they
    ''' need one. No record holds the sex, age or place limits that PrescricaoNaoPermitida names,
    ''' so those are not checked.
    ''' </summary>
    Private Function AvaliaViabilidade() As RegraMensagemValidacao
        If _dados.Prescricoes?.Count > 0 AndAlso Not _dados.Decisao.CodEquipe.HasValue Then
            Return New RegraMensagemValidacao With {.Escopo = "Prescricoes", .Mensagem = "Prescrição necessita de uma equipe na decisão!"}
        End If

        Return Nothing
    End Function

End Class

Partial Public Class RegrasQuestionario

    ''' <summary>
    ''' With QuestionarioObrigatorioPrimDecisao on, the first decision needs the four answers of the
    ''' questionnaire (consciousness, airways, pulse, exposure). A missing parameter counts as off.
    ''' </summary>
    Private Function AvaliaObrigatoriedade() As RegraMensagemValidacao
        If _dados.Decisao.TipoDecisao = eTipoDecisao.Primeira AndAlso BOParametro.ExtraiValorBoolean(eParametros.QuestionarioObrigatorioPrimDecisao, Nothing, Nothing).GetValueOrDefault(False) Then
            With _dados.Decisao
                If Not (.CodConsciencia.HasValue AndAlso .CodVias.HasValue AndAlso .CodPulso.HasValue AndAlso .CodExposicao.HasValue) Then
                    Return New RegraMensagemValidacao With {.Escopo = "Decisao.Questionario", .Mensagem = "Questionário não informado!"}
                End If
            End With
        End If

        Return Nothing
    End Function

End Class

Partial Public Class RegrasDiagnostico

    ''' <summary>
    ''' A decision where no care was given (the two that RegrasCondutas names) needs no diagnosis:
    ''' the team's cancellation (GeradorDecisaoEquipe) carries neither CID10 nor type of help.
    ''' </summary>
    Private Function DispensaDiagnostico() As Boolean
        Return {eDecisoes.APHNaoRealizado, eDecisoes.Cancelado}.Contains(CType(_dados.Decisao.Decisao.Value, eDecisoes))
    End Function

End Class
End Namespace
