Imports EVTADOR.SuporteOperacoes.Abertura.Validacoes

Namespace SuporteOperacoes.Abertura.Validacoes

    Public Class RegraServicoInfoCliente
        Implements IRegraValidacaoAbertura

        Private _Ordem As Integer
        Private _info As ChamadoAberturaDados
        Private ReadOnly _codCentral As Integer

        Public Property Ordem() As Integer Implements IRegraValidacaoAbertura.Ordem
            Get
                Return _Ordem
            End Get
            Set(ByVal value As Integer)
                _Ordem = value
            End Set
        End Property

        Public Sub New(ByVal codCentral As Integer)
            _codCentral = codCentral
        End Sub

        ''' <summary>
        ''' This rule never returns a message. It only fills the request and patient from client
        ''' data when a client is found.
        ''' </summary>
        Public Function AplicaRegra(ByVal info As ChamadoAberturaDados, Optional ByVal trans As Object = Nothing) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoAbertura.AplicaRegra
            InicializaVars(info)

            Dim msgEscopo As RegraMensagemValidacao = AvaliaInfoCliente()
            If (msgEscopo IsNot Nothing) Then
                Return New List(Of RegraMensagemValidacao) From {msgEscopo}
            End If

            Return Nothing
        End Function

        Private Sub InicializaVars(ByVal info As ChamadoAberturaDados)
            _info = info
        End Sub

        Private Function AvaliaInfoCliente() As RegraMensagemValidacao

            ' Consulta obter informações do cliente identificado se o parâmetro retornar valor 1.
            Dim obtemInfoCliente = BOParametro.ExtraiValorBoolean(eParametros.ObtemInfoCliente, Nothing, Nothing)
            ' A missing flag counts as False, which leaves the request data untouched.
            If obtemInfoCliente.GetValueOrDefault(False) Then
                ' Preenchendo dados do requerente de acordo com dados do cliente.
                Dim cliente As BOCliente = Nothing
                ' Both the type and the code are needed to try the external query. If either is
                ' missing, or the type has no external query, the local lookup runs instead when a
                ' code is given.
                If _info.Chamado.TipoCliente.HasValue AndAlso
                Not String.IsNullOrWhiteSpace(_info.Chamado.CodCliente) AndAlso
                BOSAPHInteroperacao.ConsultaExternaBeneficiario(_info.Chamado.TipoCliente.Value) Then

                    'Se o Convenio está cadastrado dentro do TW
                        ' Verifica se a pesquisa será realizada por CPF ou CodCliente.
                        Dim chaveBusca As String
                        ' The lookup key is chosen by the integration setting. In CPF/CNPJ mode,
                        ' the patient's CpfCnpj is sent as is, even when blank.
                        If (BeneficiariosIntegracao.TipoChave = eTipoChave.CodCliente) Then
                            chaveBusca = _info.Chamado.CodCliente
                        Else
                            chaveBusca = _info.Paciente.CpfCnpj
                        End If

                        ' Pesquisa informações do paciente via API.
                        Dim resultadoPesquisa = BeneficiariosIntegracao.ObterDetalhesBeneficiario(chaveBusca)

                        ' If the external query finds nothing, cliente stays Nothing. No local
                        ' lookup is attempted on this branch.
                        If resultadoPesquisa IsNot Nothing Then
                            ' Carrega informações do retorno caso encontre beneficiário.
                            cliente = resultadoPesquisa.Cliente
                        End If
                ElseIf Not String.IsNullOrWhiteSpace(_info.Chamado.CodCliente) Then
                    ' At most one record is requested, and only the first match is used.
                    Dim clientes = BOCliente.CarregaArray(
                    New FiltroCliente With {.CodCliente = _info.Chamado.CodCliente},
                    1,
                    Nothing)

                    If clientes.Length > 0 Then
                        cliente = clientes(0)
                    End If
                End If

                ' When no client is found, the request and patient keep their current data, with
                ' no message.
                If (cliente IsNot Nothing) Then
                    AjustaInfoCliente(cliente)
                End If

            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Names, client type and CPF/CNPJ are overwritten with the client's values even when the
        ''' request already had them.
        ''' </summary>
        Private Sub AjustaInfoCliente(ByVal cliente As BOCliente)

            Dim chamado As BOChamado = _info.Chamado
            Dim paciente As BOPaciente = _info.Paciente

            chamado.NomeCliente = cliente.Nome
            ' This can replace the type that was used above to decide whether the external query
            ' ran.
            chamado.TipoCliente = cliente.CodTipoCl

            paciente.NomeCliente = cliente.Nome
            paciente.TipoCliente = cliente.CodTipoCl
            paciente.CpfCnpj = cliente.CpfCnpj
            paciente.Bandeiras = cliente.Bandeiras

            ' The care category is replaced only when one is decided. Otherwise the patient keeps
            ' the previous CodCa.
            Dim ca = cliente.DecideCategoriaAtencao(Nothing)
            If (ca IsNot Nothing) Then
                _info.Paciente.CodCa = ca.CodCA
            End If

        End Sub

    End Class

End Namespace
