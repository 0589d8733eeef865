' Validates one decision record's working data by running a fixed set of rules and returning the
' messages from the first rule that reports any. The constructor stores the data and builds the
' rule list. ValidaRegras sorts the rules by Ordem and applies each one to that same data,
' stopping at the first non-empty result. An empty list means every rule passed.
Imports EVTADOR.SuporteOperacoes.Eventos

Namespace SuporteOperacoes.Decisao
    Public Class DecisaoValidadorRegistro

        Private _regras As List(Of IRegraValidacaoDecisao)
        Private _dados As RegistroDecisaoDadosTrabalho

        Public Sub New(dados As RegistroDecisaoDadosTrabalho)
            _dados = dados
            InicializaRegras()
        End Sub

        Private Sub InicializaRegras()
            ' ValidaRegras sorts by Ordem, so a rule's place in this list does not decide when it
            ' runs. OrderBy is stable, so list position only matters between rules with equal
            ' Ordem.
            _regras = New List(Of IRegraValidacaoDecisao) From {
                    New Validacoes.RegrasGerais With {.Ordem = 0},
                    New Validacoes.RegrasTipoDecisao With {.Ordem = 20},
                    New Validacoes.RegrasUsuario With {.Ordem = 30},
                    New Validacoes.RegrasDiagnostico With {.Ordem = 40},
                    New Validacoes.RegrasGravidade With {.Ordem = 50},
                    New Validacoes.RegrasTransporte With {.Ordem = 60},
                    New Validacoes.RegrasPaciente With {.Ordem = 70},
                    New Validacoes.RegrasMotivoChamado With {.Ordem = 80},
                    New Validacoes.RegrasQuestionario With {.Ordem = 90},
                    New Validacoes.RegrasOrigem With {.Ordem = 100},
                    New Validacoes.RegrasDestino With {.Ordem = 110},
                    New Validacoes.RegrasEquipe With {.Ordem = 120},
                    New Validacoes.RegrasRetornoTransporte With {.Ordem = 130},
                    New Validacoes.RegrasIncidente With {.Ordem = 140},
                    New Validacoes.RegrasIncidenteLocal With {.Ordem = 150},
                    New RegistroDecisaoRegrasMotivoManterRegulacao With {.Ordem = 160},
                    New Validacoes.RegrasCondutas With {.Ordem = 170},
                    New Validacoes.RegrasPrescricoes With {.Ordem = 180}
                }
        End Sub

        Friend Function ValidaRegras() As List(Of RegraMensagemValidacao)
            Dim msgs As New List(Of RegraMensagemValidacao)

            For Each regra In _regras.OrderBy(Function(x) x.Ordem)
                Dim msgsRegra = regra.AplicaRegra(_dados)
                ' A rule that returns Nothing counts as passed: Nothing?.Count > 0 evaluates to
                ' Nothing, which If treats as False.
                If msgsRegra?.Count > 0 Then
                    Return msgsRegra
                End If
            Next

            ' This is reached only when every rule passed, so the caller gets an empty list rather
            ' than Nothing.
            Return msgs
        End Function

    End Class
End Namespace
