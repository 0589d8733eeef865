' Runs one check, AvaliaObrigatoriedade, against the work data stored in _dados, and wraps its
' message, if there is one, in a one-element list. Nothing means the record passes.
Namespace SuporteOperacoes.Decisao.Validacoes
    Partial Public Class RegrasGravidade
        Implements IRegraValidacaoDecisao

        Private _dados As RegistroDecisaoDadosTrabalho

        Public Property Ordem As Integer Implements IRegraValidacaoDecisao.Ordem

        Public Function AplicaRegra(dados As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoDecisao.AplicaRegra
            ' This must be set before the check runs, because the check reads _dados.
            _dados = dados

            Dim result As RegraMensagemValidacao = AvaliaObrigatoriedade()

            Return If(result Is Nothing, Nothing, New List(Of RegraMensagemValidacao) From {result})
        End Function
    End Class
End Namespace
