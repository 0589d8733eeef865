' Decision validation rule: Ordem plus AplicaRegra returning messages, with no transaction
' parameter.
Namespace SuporteOperacoes.Decisao
    Public Interface IRegraValidacaoDecisao
        Property Ordem As Integer

        Function AplicaRegra(dados As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao)
    End Interface
End Namespace
