' Validates the data for opening a call by running an ordered set of rules and stopping at the
' first rule that reports messages. The constructor fixes the rule set once. Seven base rules are
' always added. Nine service-parameter rules are added only when the call's motive is Servico and
' BOUsuario.EhUnidadeDeSaude holds for its user. The default central is loaded only when those
' extra rules need its code.
Imports EVTADOR.CadastroBasico.Central
Imports EVTADOR.SuporteOperacoes.Abertura.Validacoes

Namespace SuporteOperacoes.Abertura


    Public Class ChamadoValidadorAbertura

        ''' <summary>
        ''' ValidaRegras sorts these by Ordem, so the order of the Add calls does not decide the run
        ''' order.
        ''' </summary>
        Private _regras As List(Of IRegraValidacaoAbertura)
        Private ReadOnly _dados As ChamadoAberturaDados
        Private _centralPadrao As BOCentral

        ''' <summary>
        ''' Loaded through CarregaPadrao on first access and reused after that; CodCentral.Value
        ''' throws if the loaded central has no code.
        ''' </summary>
        Public ReadOnly Property CentralPadrao As BOCentral
            Get
                If _centralPadrao Is Nothing Then
                    _centralPadrao = New BOCentral
                    _centralPadrao.CarregaPadrao()
                End If
                Return _centralPadrao
            End Get
        End Property

        Public Sub New(ByVal dados As ChamadoAberturaDados)
            _dados = dados

            InicializaRegras()
        End Sub

        Private Sub InicializaRegras()
            _regras = New List(Of IRegraValidacaoAbertura)
            _regras.Add(New RegrasChamado() With {.Ordem = 10})
            _regras.Add(New RegrasOrigem() With {.Ordem = 20})
            _regras.Add(New RegrasDestino() With {.Ordem = 40})
            _regras.Add(New RegrasServico() With {.Ordem = 50})
            _regras.Add(New RegrasUsuario() With {.Ordem = 60})
            _regras.Add(New RegrasPaciente() With {.Ordem = 70})
            _regras.Add(New RegrasDecisao() With {.Ordem = 80})

            ' A missing motive is read as the enum default, so such a call gets only the base
            ' rules unless that default is Servico.
            If _dados.Chamado.Motivo.GetValueOrDefault() = eMotivo.Servico AndAlso _
                BOUsuario.EhUnidadeDeSaude(_dados.Chamado.CodUsuario) Then

                Dim codCentral As Integer = CentralPadrao.CodCentral.Value
                ' Ordem values from 110 to 190 place these after every base rule, in the order
                ' written rather than by class number.
                _regras.Add(New RegraParametroServico1(codCentral) With {.Ordem = 110})
                _regras.Add(New RegraParametroServico2(codCentral) With {.Ordem = 120})
                _regras.Add(New RegraParametroServico6(codCentral) With {.Ordem = 130})
                _regras.Add(New RegraParametroServico10(codCentral) With {.Ordem = 140})
                _regras.Add(New RegraParametroServico9(codCentral) With {.Ordem = 150})
                _regras.Add(New RegraParametroServico7(codCentral) With {.Ordem = 160})
                _regras.Add(New RegraParametroServico11(codCentral) With {.Ordem = 170})
                _regras.Add(New RegraParametroServico12(codCentral) With {.Ordem = 180})
                _regras.Add(New RegraServicoInfoCliente(codCentral) With {.Ordem = 190})
            End If
        End Sub

        Public Function ValidaRegras(Optional ByVal trans As Object = Nothing) As List(Of RegraMensagemValidacao)
            Dim retorno As New List(Of RegraMensagemValidacao)

            ' The first rule that returns a non-empty list ends validation, and only that rule's
            ' messages are returned.
            For Each regra In _regras.OrderBy(Function(x) x.Ordem)
                Dim retRegra = regra.AplicaRegra(_dados, trans)

                ' A Nothing result counts as no messages, because Nothing?.Count compared with 0
                ' is not True.
                If retRegra?.Count > 0 Then
                    Return retRegra
                End If
            Next

            ' An empty list means every rule passed.
            Return retorno
        End Function
    End Class

End Namespace
