' Checks that a record's decision value is allowed for its decision type. First-type decisions
' accept only the intervention-related and neutral values. Second-type decisions accept removal,
' cancellation or NaoSeAplica, and accept APHNaoRealizado only with a description. Any other type,
' or a decision outside the allowed set, yields one message scoped to the offending field.
Imports SAPHPBO.Enumeradores
Imports TeldeRex

Namespace SuporteOperacoes.Decisao.Validacoes
    Public Class RegrasTipoDecisao
        Implements IRegraValidacaoDecisao

        Private _dados As RegistroDecisaoDadosTrabalho

        Public Property Ordem As Integer Implements IRegraValidacaoDecisao.Ordem

        Public Function AplicaRegra(dados As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoDecisao.AplicaRegra
            ' AvaliaTipo and its helpers read the record from this field, so it must be assigned
            ' first.
            _dados = dados

            Dim result As RegraMensagemValidacao = AvaliaTipo()

            Return If(result Is Nothing, Nothing, New List(Of RegraMensagemValidacao) From {result})
        End Function

        Private Function AvaliaTipo() As RegraMensagemValidacao
            ' TipoDecisao.Value requires a decision type to be set. A type other than Primeira or
            ' Segunda falls to Case Else as invalid.
            Select Case _dados.Decisao.TipoDecisao.Value
                Case eTipoDecisao.Primeira
                    Return AvaliaPrimeiraDecisao()
                Case eTipoDecisao.Segunda
                    Return AvaliaSegundaDecisao()
                Case Else
                    Return New RegraMensagemValidacao With {
                        .Escopo = "Decisao.TipoDecisao",
                        .Mensagem = "Tipo de decisão inválido!"
                    }
            End Select
        End Function

        Private Function AvaliaPrimeiraDecisao() As RegraMensagemValidacao
            Select Case _dados.Decisao.Decisao
                ' NaoSeAplica is accepted here and also by AvaliaSegundaDecisao, so it is the one
                ' value valid for both types.
                Case eDecisoes.IntervencaoNecessariaEPossivel, eDecisoes.IntervencaoNecessariaESemMeios, eDecisoes.IntervencaoNaoPertinente, eDecisoes.SemDadosParaDecidir, eDecisoes.MantemRegulacao, eDecisoes.NaoSeAplica
                    Return Nothing
                Case Else
                    Return New RegraMensagemValidacao With {
                            .Escopo = "Decisao.Decisao",
                            .Mensagem = "Decisão incompatível com tipo de decisão!"
                        }
            End Select
        End Function

        Private Function AvaliaSegundaDecisao() As RegraMensagemValidacao
            Select Case _dados.Decisao.Decisao
                Case eDecisoes.RemocaoNecessariaEPossivel, eDecisoes.RemocaoNaoNecessaria, eDecisoes.Cancelado, eDecisoes.NaoSeAplica
                    Return Nothing
                ' APHNaoRealizado is allowed for the second type only when it also passes the
                ' description check.
                Case eDecisoes.APHNaoRealizado
                    Return AvaliaTipo2APHNaoRealizado()
                Case Else
                    Return New RegraMensagemValidacao With {
                            .Escopo = "Decisao.Decisao",
                            .Mensagem = "Decisão incompatível com tipo de decisão!"
                        }
            End Select
        End Function

        Private Function AvaliaTipo2APHNaoRealizado() As RegraMensagemValidacao
            ' A description made only of spaces counts as missing. For example, "   " fails and
            ' raises msg.023.
            If String.IsNullOrWhiteSpace(_dados.Decisao.Descricao) Then
                Return New RegraMensagemValidacao With {
                        .Escopo = "Decisao.Descricao",
                        .Mensagem = ML.Valor("frmChDecisao.msg.023")
                    }
            End If

            Return Nothing
        End Function
    End Class
End Namespace
