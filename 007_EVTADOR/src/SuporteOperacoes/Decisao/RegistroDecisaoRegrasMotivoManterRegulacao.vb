' Checks the reason code for keeping a call in regulation. AplicaRegra stores the working data in
' _dados and runs AvaliaPertinencia. Only when that returns Nothing does it run
' AvaliaObrigatoriedade. It then wraps the first message found in a one-item list, or returns
' Nothing when both checks pass.
Imports EVTADOR.SuporteOperacoes.Decisao
Imports SAPHPBO.Enumeradores
Imports TeldeRex

Namespace SuporteOperacoes.Decisao
Public Class RegistroDecisaoRegrasMotivoManterRegulacao
    Implements IRegraValidacaoDecisao

    Private _dados As RegistroDecisaoDadosTrabalho

    Public Property Ordem As Integer Implements IRegraValidacaoDecisao.Ordem

    Public Function AplicaRegra(dados As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoDecisao.AplicaRegra
        Dim result As List(Of RegraMensagemValidacao)
        Dim retorno As RegraMensagemValidacao

        _dados = dados

        retorno = AvaliaPertinencia()

        If retorno Is Nothing Then
            retorno = AvaliaObrigatoriedade()
        End If

        If Not retorno Is Nothing Then
            result = New List(Of RegraMensagemValidacao) From {retorno}
        Else
            result = Nothing
        End If

        Return result

    End Function

    Private Function AvaliaPertinencia() As RegraMensagemValidacao
        Dim result As RegraMensagemValidacao
        Dim invalido As Boolean?

        ' The comparison is lifted, so a Nothing decision makes invalido Nothing, and the inner
        ' test excludes Nothing. As a result, only a known decision other than MantemRegulacao
        ' that still carries a reason code gets a message.
        invalido = _dados.Decisao.Decisao <> eDecisoes.MantemRegulacao

        If (invalido Is Nothing OrElse invalido) Then
            If _dados.Decisao.CodMotivoManterRegulacao IsNot Nothing AndAlso invalido IsNot Nothing Then 'Valido=False
                result = New RegraMensagemValidacao With {
                    .Escopo = "Decisao.CodMotivoManterRegulacao",
                    .Mensagem = "Decisão não permite motivo para manter em regulação!"
                }
            End If
        End If

        ' result is never assigned when no check fires, so the function returns Nothing.
        Return result
    End Function

    Private Function AvaliaObrigatoriedade() As RegraMensagemValidacao
        Dim result As RegraMensagemValidacao
        Dim inconsistente, tipoDeSocorro, manterRegulacao As Boolean?

        tipoDeSocorro = _dados.Decisao.TipoDecisao = eTipoDecisao.Primeira
        manterRegulacao = _dados.Decisao.Decisao = eDecisoes.MantemRegulacao

        ' Nullable AndAlso gives True only when the decision is a first one and also
        ' MantemRegulacao; only then is a missing reason code reported. For example, a first
        ' decision with MantemRegulacao and CodMotivoManterRegulacao Nothing returns message key
        ' 007a.
        inconsistente = tipoDeSocorro AndAlso manterRegulacao

        If (inconsistente Is Nothing OrElse inconsistente) Then
            If _dados.Decisao.CodMotivoManterRegulacao Is Nothing AndAlso inconsistente IsNot Nothing Then '=True
                result = New RegraMensagemValidacao With {
                    .Escopo = "Decisao.CodMotivoManterRegulacao",
                    .Mensagem = ML.Valor("frmChDecisao.msg.007a")
                }
            End If
        End If

        Return result
    End Function

End Class
End Namespace
