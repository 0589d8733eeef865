' Validates the service chosen for a call being opened. AvaliaServico loads the service and
' signals a missing or unknown one by throwing ApplicationException. AplicaRegra turns that
' exception into a message scoped to Chamado.CodServico. The motive check and the city check run
' next on the loaded service, and the first failure stops the chain. The result is a one-item
' list, or Nothing when everything passes.
Imports EVTADOR.SuporteOperacoes.Abertura

Namespace SuporteOperacoes.Abertura.Validacoes
''' <summary>
''' Implementa as regras sobre Servicos durante a abertura de chamados.
''' </summary>
Public Class RegrasServico
    Implements IRegraValidacaoAbertura

    Public Property Ordem As Integer Implements IRegraValidacaoAbertura.Ordem

    ''' <summary>
    ''' Replaced on each AplicaRegra call.
    ''' </summary>
    Private _info As ChamadoAberturaDados

    Public Function AplicaRegra(info As ChamadoAberturaDados, Optional trans As Object = Nothing) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoAbertura.AplicaRegra
        InicializaVars(info)
        Dim retorno As List(Of RegraMensagemValidacao) = Nothing

        Dim msg As RegraMensagemValidacao = Nothing
        Dim serv As BOServicoApoio = Nothing

        ' Any exception thrown while loading becomes a message carrying the exception text, not
        ' only the two raised in AvaliaServico.
        Try
            serv = AvaliaServico()
        Catch ex As Exception
            msg = New RegraMensagemValidacao With {
                .Escopo = "Chamado.CodServico",
                .Mensagem = ex.Message
            }
        End Try

        ' When the catch set msg, serv is Nothing, but both later checks are skipped, so they
        ' always receive a loaded service.
        If msg Is Nothing Then msg = AvaliaMotivo(serv)
        If msg Is Nothing Then msg = AvaliaCidade(serv)

        If msg IsNot Nothing Then
            retorno = New List(Of RegraMensagemValidacao) From {msg}
        End If

        Return retorno
    End Function

#Region " Metodos Auxiliares "

    Private Sub InicializaVars(info As ChamadoAberturaDados)
        _info = info
    End Sub

    Private Function AvaliaServico() As BOServicoApoio
        ' Servico é obrigatório.
        If Not _info.Chamado.CodServico.HasValue Then Throw New ApplicationException("Serviço não especificado para o chamado.")

        Dim servico = New BOServicoApoio()
        If Not servico.Carrega(_info.Chamado.CodServico.Value, Nothing) Then Throw New ApplicationException($"Serviço '{_info.Chamado.CodServico}' não encontrado.")

        Return servico
    End Function

    Private Function AvaliaMotivo(servico As BOServicoApoio) As RegraMensagemValidacao
        ' Verifica se o serviço especificado está apto a receber chamados para o motivo especificado.
        Dim msg As RegraMensagemValidacao = Nothing

        ' The service's flow for the call's motive decides the result; only NaoPermitido fails.
        ' The message names the motive through BOMotivo.Valor2Texto.
        If servico.Fluxo(CType(_info.Chamado.Motivo, eMotivo)) = eServicoFluxo.NaoPermitido Then _
            msg = New RegraMensagemValidacao With {
                .Escopo = "Chamado.CodServico",
                .Mensagem = $"O serviço '{servico.Nome}' não está habilitado para solicitações de {BOMotivo.Valor2Texto(_info.Chamado.Motivo)}."
            }

        Return msg
    End Function

    Private Function AvaliaCidade(servico As BOServicoApoio) As RegraMensagemValidacao
        ' Avalia se as cidades do serviço informado incluem a cidade ao qual o bairro informado está associado.
        Dim msg As RegraMensagemValidacao = Nothing

        ' Services flagged to ignore city links pass here without loading the neighbourhood; the
        ' function then returns Nothing.
        If servico.IgnorarVinculosCidades.GetValueOrDefault(False) Then Exit Function

        ' Verifica se o servico solicitado está apto a atender a cidade de origem do chamado.
        If _info.Origem?.CodBairro IsNot Nothing Then

            Dim bairro = New BOBairro
            ' The neighbourhood is loaded independently of RegrasOrigem, so an unknown code is
            ' reported here too.
            If Not bairro.Carrega(_info.Origem?.CodBairro, Nothing) Then Return New RegraMensagemValidacao With {
                .Escopo = "Origem.CodBairro",
                .Mensagem = String.Format("Bairro de origem {0} não encontrado.", _info.Origem?.CodBairro)
            }

            ' Only the first service-city link for the neighbourhood's city is compared. No link
            ' means the check passes. A link for which BOMisc.Mudou returns True against the
            ' call's CodServico produces the error.
            Dim cidservico As BOServicoApoioCidade = BOServicoApoioCidade.CarregaArray(New FiltroServicoApoioCidade With {.CodCidade = bairro.CodCidade}, 1, Nothing).FirstOrDefault
            If cidservico IsNot Nothing AndAlso BOMisc.Mudou(_info.Chamado.CodServico, cidservico.CodServico) Then
                Return New RegraMensagemValidacao With {
                    .Escopo = "Origem.CodBairro",
                    .Mensagem = $"A cidade {bairro.Cidade.Nome} não está apta a receber solicitações deste serviço."
                }
            End If

        End If

        Return msg
    End Function

#End Region

End Class
End Namespace
