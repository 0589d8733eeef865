Imports SAPHPBO.Enumeradores

Namespace SuporteOperacoes.Decisao.Validacoes
    Partial Public Class RegrasGravidade

        ''' <summary>
        ''' Severity is required except where no care was given, as DispensaDiagnostico: the team's
        ''' cancellation carries none, while its other decisions always fill it
        ''' (GeradorDecisaoEquipe). Nothing else tells which decisions need it.
        ''' </summary>
        Private Function AvaliaObrigatoriedade() As RegraMensagemValidacao
            If _dados.Decisao.Gravidade Is Nothing AndAlso Not {eDecisoes.APHNaoRealizado, eDecisoes.Cancelado}.Contains(CType(_dados.Decisao.Decisao.Value, eDecisoes)) Then
                Return New RegraMensagemValidacao With {.Escopo = "Decisao.Gravidade", .Mensagem = "Gravidade não informada!"}
            End If

            Return Nothing
        End Function
    End Class
End Namespace
