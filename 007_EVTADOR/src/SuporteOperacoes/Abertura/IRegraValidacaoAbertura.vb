' Opening validation rule exposing Ordem and returning messages; its transaction argument defaults
' to Nothing.
Namespace SuporteOperacoes.Abertura
    Public Interface IRegraValidacaoAbertura
        Property Ordem As Integer

        Function AplicaRegra(info As ChamadoAberturaDados, Optional trans As Object = Nothing) As List(Of RegraMensagemValidacao)
    End Interface

End Namespace
