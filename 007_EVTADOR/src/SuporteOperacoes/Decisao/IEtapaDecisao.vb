' Decision step with an Ordem and Executa returning validation messages.
Namespace SuporteOperacoes.Decisao
    Public Interface IEtapaDecisao
        Property Ordem As Integer

        Function Executa(registro As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao)
    End Interface
End Namespace
