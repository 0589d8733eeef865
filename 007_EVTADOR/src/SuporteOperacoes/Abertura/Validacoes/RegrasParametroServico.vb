Imports EVTADOR.SuporteOperacoes.Abertura.Validacoes


Namespace SuporteOperacoes.Abertura.Validacoes

#Region "Regras Parametro Servico"

    ''' <summary>
    ''' REGRA: Parametro Servico AbreChamado
    ''' Misc 14-42
    ''' </summary>
    ''' <remarks></remarks>
    Public Class RegraParametroServico1
        Implements IRegraValidacaoAbertura

        Const TIPO_PARAMETRO As BOParametroServico.eTiposParametro = BOParametroServico.eTiposParametro.AbreChamado

        Private _Ordem As Integer
        Private _info As ChamadoAberturaDados
        Private _codCentral As Integer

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
        ''' Passing is signalled by Nothing, not by an empty list, so callers must treat Nothing as
        ''' "no messages". At most one message is ever returned.
        ''' </summary>
        Public Function AplicaRegra(
        ByVal info As ChamadoAberturaDados,
        Optional ByVal trans As Object = Nothing
        ) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoAbertura.AplicaRegra

            ' The request data is kept in a field for the private evaluator, so each call replaces
            ' the data stored by the previous call.
            InicializaVars(info)

            Dim msgEscopo As RegraMensagemValidacao = AvaliaServico()
            If (msgEscopo IsNot Nothing) Then
                Return New List(Of RegraMensagemValidacao) From {msgEscopo}
            End If

            Return Nothing
        End Function

        Private Sub InicializaVars(
        ByVal info As ChamadoAberturaDados
        )
            _info = info
        End Sub

        Private Function AvaliaServico(
        ) As RegraMensagemValidacao

            ' The setting is looked up by parameter type, central, the request's service and the
            ' origin hospital. If it cannot be loaded, opening is blocked rather than allowed by
            ' default.
            Dim paramServico As New BOParametroServico
            If Not paramServico.CarregaAK1(
            BOParametroServico.eTiposParametro.AbreChamado,
            _codCentral,
            _info.Chamado.CodServico,
            _info.Origem.CodHospital,
            Nothing
            ) Then
                Return New RegraMensagemValidacao With {
                    .Escopo = "Chamado.CodServico",
                    .Mensagem = String.Format("Não foi possível carregar a parametrização do serviço ({0}).", BOParametroServico.eTiposParametro.AbreChamado)
                }
            End If

            ' This rule is inverted compared with the others: True allows opening. A missing value
            ' counts as False, so the request is refused unless the service explicitly allows it.
            If Not paramServico.ValorBit.GetValueOrDefault(False) Then
                Return New RegraMensagemValidacao With {
                    .Escopo = "Chamado.CodServico",
                    .Mensagem = String.Format("Parâmetro {0}: Solicitação de transporte não pode ser aberta para este serviço.", paramServico.Nome)
                }
            End If

            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' REGRA: Parametro Servico SenhaLeitoDestinoObrigatorio
    ''' Misc 14-42
    ''' </summary>
    ''' <remarks></remarks>
    Public Class RegraParametroServico2
        Implements IRegraValidacaoAbertura

        Const TIPO_PARAMETRO As BOParametroServico.eTiposParametro = BOParametroServico.eTiposParametro.SenhaLeitoDestinoObrigatorio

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
        ''' Returns Nothing when the rule passes, or a single message.
        ''' </summary>
        Public Function AplicaRegra(
        ByVal info As ChamadoAberturaDados,
        Optional ByVal trans As Object = Nothing
        ) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoAbertura.AplicaRegra

            InicializaVars(info)

            Dim msgEscopo As RegraMensagemValidacao = AvaliaSenhaLeitoDestino()
            If (msgEscopo IsNot Nothing) Then
                Return New List(Of RegraMensagemValidacao) From {msgEscopo}
            End If

            Return Nothing
        End Function

        Private Sub InicializaVars(
        ByVal info As ChamadoAberturaDados
        )
            _info = info
        End Sub

        ''' <summary>
        ''' The setting is read only when the destination is a hospital and the bed code is blank. A
        ''' filled code or an address destination never triggers the lookup, so a load failure
        ''' cannot block those requests.
        ''' </summary>
        Private Function AvaliaSenhaLeitoDestino(
        ) As RegraMensagemValidacao

            ' Somente avalia se possui destino com Cod Hospital
            If (_info.Destino IsNot Nothing) AndAlso
            (_info.Destino.CodHospital.HasValue) AndAlso
            (String.IsNullOrWhiteSpace(_info.Destino.SenhaLeitoDestino)) Then

                Dim paramServico As New BOParametroServico
                If Not paramServico.CarregaAK1(
                BOParametroServico.eTiposParametro.SenhaLeitoDestinoObrigatorio,
                _codCentral,
                _info.Chamado.CodServico,
                _info.Origem.CodHospital,
                Nothing
                ) Then
                    Return New RegraMensagemValidacao With {
                        .Escopo = "Chamado.CodServico",
                        .Mensagem = String.Format("Não foi possível carregar a parametrização do serviço ({0}).", BOParametroServico.eTiposParametro.SenhaLeitoDestinoObrigatorio)
                    }
                End If

                ' The code is already known to be blank at this point, so a True setting alone
                ' produces the error. A missing value counts as False.
                If (paramServico.ValorBit.GetValueOrDefault(False)) Then
                    Return New RegraMensagemValidacao With {
                        .Escopo = "Destino.SenhaLeitoDestino",
                        .Mensagem = String.Format("Parâmetro {0}: Senha leito destino obrigatória para solicitações de transporte deste serviço.", paramServico.Nome)
                    }
                End If
            End If

            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' REGRA: Parametro Servico SinaisVitaisObrigatorio
    ''' Misc 14-42
    ''' </summary>
    ''' <remarks></remarks>
    Public Class RegraParametroServico6
        Implements IRegraValidacaoAbertura

        Const TIPO_PARAMETRO As BOParametroServico.eTiposParametro = BOParametroServico.eTiposParametro.SinaisVitaisObrigatorio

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
        ''' Returns Nothing when the rule passes, or a single message.
        ''' </summary>
        Public Function AplicaRegra(
        ByVal info As ChamadoAberturaDados,
        Optional ByVal trans As Object = Nothing
        ) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoAbertura.AplicaRegra

            InicializaVars(info)

            Dim msgEscopo As RegraMensagemValidacao = AvaliaSinaisVitais()
            If (msgEscopo IsNot Nothing) Then
                Return New List(Of RegraMensagemValidacao) From {msgEscopo}
            End If

            Return Nothing
        End Function

        Private Sub InicializaVars(
        ByVal info As ChamadoAberturaDados
        )
            _info = info
        End Sub

        Private Function AvaliaSinaisVitais(
        ) As RegraMensagemValidacao

            ' The setting is loaded on every call, even when vital signs are present, so a load
            ' failure blocks opening regardless of the data.
            Dim paramServico As New BOParametroServico
            If Not paramServico.CarregaAK1(
            BOParametroServico.eTiposParametro.SinaisVitaisObrigatorio,
            _codCentral,
            _info.Chamado.CodServico,
            _info.Origem.CodHospital,
            Nothing
            ) Then
                Return New RegraMensagemValidacao With {
                    .Escopo = "Chamado.CodServico",
                    .Mensagem = String.Format("Não foi possível carregar a parametrização do serviço ({0}).", BOParametroServico.eTiposParametro.SinaisVitaisObrigatorio)
                }
            End If

            If (paramServico.ValorBit.GetValueOrDefault(False)) Then
                ' A Nothing list fails here. An empty list passes this check but fails on the
                ' first item of the loop below.
                If _info.SinaisVitais Is Nothing Then
                    Return New RegraMensagemValidacao With {
                        .Escopo = "SinaisVitais",
                        .Mensagem = String.Format("Parâmetro {0}: Sinais vitais são obrigatórios para solicitações de transporte deste serviço.", paramServico.Nome)
                    }
                End If

                ' Each of these eight questions must appear at least once. Only the presence of
                ' the question code is checked, not the answer value, and duplicates are accepted.
                Dim arrayQuestao As SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais() = {
                SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.IdentificadorETS,
                SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.IdentificadorENF,
                SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.PAS_PressaoArterialSistolica,
                SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.PAD_PressaoArterialDiastolica,
                SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.FC_FrequenciaCardiaca,
                SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.FR_FrequenciaRespiratoria,
                SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.SAT_SaturacaoOximetria,
                SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.BemEstarGeral
            }

                For Each campo As SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais In arrayQuestao
                    ' The first missing question ends the check with the same message as a Nothing
                    ' list, so the message does not say which question is missing.
                    If Not _info.SinaisVitais.Any(Function(x) x.CodQuestao = campo) Then
                        Return New RegraMensagemValidacao With {
                            .Escopo = "SinaisVitais",
                            .Mensagem = String.Format("Parâmetro {0}: Sinais vitais são obrigatórios para solicitações de transporte deste serviço.", paramServico.Nome)
                        }
                    End If
                Next
            End If

            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' REGRA: Parametro Servico CodConvenioObrigatorio
    ''' Misc 14-42
    ''' </summary>
    ''' <remarks></remarks>
    Public Class RegraParametroServico7
        Implements IRegraValidacaoAbertura

        Const TIPO_PARAMETRO As BOParametroServico.eTiposParametro = BOParametroServico.eTiposParametro.CodConvenioObrigatorio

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
        ''' Returns Nothing when the rule passes, or a single message.
        ''' </summary>
        Public Function AplicaRegra(
        ByVal info As ChamadoAberturaDados,
        Optional ByVal trans As Object = Nothing
        ) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoAbertura.AplicaRegra

            InicializaVars(info)

            Dim msgEscopo As RegraMensagemValidacao = AvaliaCodigoConvenio()
            If msgEscopo IsNot Nothing Then
                Return New List(Of RegraMensagemValidacao) From {msgEscopo}
            End If

            Return Nothing
        End Function

        Private Sub InicializaVars(
        ByVal info As ChamadoAberturaDados
        )
            _info = info
        End Sub

        Private Function AvaliaCodigoConvenio(
        ) As RegraMensagemValidacao

            ' Loaded even when the patient already has a code, so a load failure blocks opening
            ' regardless of the data.
            Dim paramServico As New BOParametroServico
            If Not paramServico.CarregaAK1(
            BOParametroServico.eTiposParametro.CodConvenioObrigatorio,
            _codCentral,
            _info.Chamado.CodServico,
            _info.Origem.CodHospital,
            Nothing
            ) Then
                Return New RegraMensagemValidacao With {
                    .Escopo = "Chamado.CodServico",
                    .Mensagem = String.Format("Não foi possível carregar a parametrização do serviço ({0}).", BOParametroServico.eTiposParametro.CodConvenioObrigatorio)
                }
            End If

            ' Only Paciente.CodCliente is checked, not Chamado.CodCliente. If
            ' RegraParametroServico11 is applied before this rule, a non-blank default client code
            ' it writes satisfies this check.
            If (paramServico.ValorBit.GetValueOrDefault(False)) AndAlso
            String.IsNullOrWhiteSpace(_info.Paciente.CodCliente) Then
                Return New RegraMensagemValidacao With {
                    .Escopo = "Paciente.CodCliente",
                    .Mensagem = String.Format("Parâmetro {0}: Código do convênio obrigatório para solicitações de transporte deste serviço.", paramServico.Nome)
                }
            End If

            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' REGRA: Parametro Servico SelecaoDestino
    ''' Misc 17-003: Destino
    ''' </summary>
    ''' <remarks></remarks>
    Public Class RegraParametroServico9
        Implements IRegraValidacaoAbertura

        Const TIPO_PARAMETRO As BOParametroServico.eTiposParametro = BOParametroServico.eTiposParametro.SelecaoDestino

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
        ''' Returns Nothing when both checks pass, or a single message.
        ''' </summary>
        Public Function AplicaRegra(
        ByVal info As ChamadoAberturaDados,
        Optional ByVal trans As Object = Nothing
        ) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoAbertura.AplicaRegra

            InicializaVars(info)

            ' The destination details are checked only after the selection mode passes, so at most
            ' one message comes back.
            Dim msgEscopo As RegraMensagemValidacao = AvaliaSelecaoDestino()
            If (msgEscopo Is Nothing) Then
                msgEscopo = AvaliaInformacoesDestino()
            End If

            If (msgEscopo IsNot Nothing) Then
                Return New List(Of RegraMensagemValidacao) From {msgEscopo}
            End If

            Return Nothing
        End Function

        Private Sub InicializaVars(
        ByVal info As ChamadoAberturaDados
        )
            _info = info
        End Sub

        Private Function AvaliaSelecaoDestino(
        ) As RegraMensagemValidacao

            Dim paramServico As New BOParametroServico

            If Not paramServico.CarregaAK1(
            BOParametroServico.eTiposParametro.SelecaoDestino,
            _codCentral,
            _info.Chamado.CodServico,
            _info.Origem.CodHospital,
            Nothing
            ) Then
                Return New RegraMensagemValidacao With {
                    .Escopo = "Chamado.CodServico",
                    .Mensagem = String.Format("Não foi possível carregar a parametrização do serviço ({0}).", BOParametroServico.eTiposParametro.SelecaoDestino)
                }
            End If

            ' A missing integer is read as 0. A value that matches none of the cases below imposes
            ' no destination constraint, but the detail checks still run.
            Dim seleçãoDestino As eParametroSelecaoDestino = CType(paramServico.ValorInt.GetValueOrDefault(0), eParametroSelecaoDestino)
            Select Case seleçãoDestino

                Case eParametroSelecaoDestino.Unidade

                    ' With no destination, the null-conditional yields Nothing, which counts as
                    ' False, so the check fails.
                    If Not (_info.Destino?.CodHospital.HasValue).GetValueOrDefault(False) Then
                        Return New RegraMensagemValidacao With {
                            .Escopo = "Destino.CodHospital",
                            .Mensagem = String.Format("Parâmetro {0}: É necessário informar um estabelecimento de saúde como destino nas solicitações de transporte deste serviço.", paramServico.Nome)
                        }
                    End If

                Case eParametroSelecaoDestino.UnidadeOuEndereco

                    ' A district code alone satisfies this mode. Street, number and reference are
                    ' checked later by AvaliaInformacoesDestino.
                    If (_info.Destino Is Nothing) OrElse
                    ((Not _info.Destino.CodHospital.HasValue) AndAlso
                     (Not _info.Destino.CodBairro.HasValue)) Then

                        Return New RegraMensagemValidacao With {
                            .Escopo = "Destino",
                            .Mensagem = String.Format("Parâmetro {0}: É necessário informar um estabelecimento de saúde ou um endereço como destino nas solicitações de transporte deste serviço.", paramServico.Nome)
                        }
                    End If

                Case eParametroSelecaoDestino.SemIndicacao

                    ' A Nothing destination passes. Filling any one of address, number, district,
                    ' hospital or reference fails the rule. Leito is not among them.
                    If _info.Destino IsNot Nothing Then
                        If ((Not String.IsNullOrWhiteSpace(_info.Destino.Endereco)) OrElse
                        (Not String.IsNullOrWhiteSpace(_info.Destino.Numeral))) OrElse
                        (_info.Destino.CodBairro.HasValue) OrElse
                        ((_info.Destino.CodHospital.HasValue) OrElse
                         (Not String.IsNullOrWhiteSpace(_info.Destino.Referencia))) Then

                            Return New RegraMensagemValidacao With {
                            .Escopo = "Destino",
                            .Mensagem = String.Format("Parâmetro {0}: Não é permitido informar um destino nas solicitações de transporte deste serviço.", paramServico.Nome)
                            }
                        End If
                    End If

            End Select

            Return Nothing
        End Function

        ''' <summary>
        ''' This runs for any non-null destination, whatever the service setting.
        ''' </summary>
        Private Function AvaliaInformacoesDestino(
        ) As RegraMensagemValidacao

            If (_info.Destino IsNot Nothing) Then
                If (_info.Destino.CodHospital.HasValue) Then
                    ' A hospital destination needs the bed (Leito). The bed code
                    ' (SenhaLeitoDestino) is governed separately by RegraParametroServico2.
                    If (String.IsNullOrWhiteSpace(_info.Destino.Leito)) Then
                        Return New RegraMensagemValidacao With {
                            .Escopo = "Destino.Leito",
                            .Mensagem = "Leito do destino não informado."
                        }
                    End If

                Else

                    ' An address destination needs a street plus a number or a reference. For
                    ' example, Endereco "Rua A" with a blank Numeral and Referencia "ao lado da
                    ' praça" passes, while a blank Endereco always fails. The district is not
                    ' checked here.
                    If (String.IsNullOrWhiteSpace(_info.Destino.Endereco)) OrElse
                    ((String.IsNullOrWhiteSpace(_info.Destino.Numeral)) AndAlso
                    (String.IsNullOrWhiteSpace(_info.Destino.Referencia))) Then

                        Return New RegraMensagemValidacao With {
                            .Escopo = "Destino",
                            .Mensagem = "É necessário informar um destino nas solicitações de transporte deste serviço."
                        }

                    End If
                End If
            End If

            Return Nothing
        End Function

    End Class


    ''' <summary>
    ''' REGRA: Parametro Servico Gravidade
    ''' Misc 17-003: Vitima
    ''' </summary>
    ''' <remarks></remarks>
    Public Class RegraParametroServico10
        Implements IRegraValidacaoAbertura

        Const TIPO_PARAMETRO As BOParametroServico.eTiposParametro = BOParametroServico.eTiposParametro.GravidadeObrigatoria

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
        ''' Returns Nothing when the rule passes, or a single message.
        ''' </summary>
        Public Function AplicaRegra(
        ByVal info As ChamadoAberturaDados,
        Optional ByVal trans As Object = Nothing
        ) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoAbertura.AplicaRegra

            InicializaVars(info)

            Dim msgEscopo As RegraMensagemValidacao = AvaliaGravidade()
            If (msgEscopo IsNot Nothing) Then
                Return New List(Of RegraMensagemValidacao) From {msgEscopo}
            End If

            Return Nothing
        End Function

        Private Sub InicializaVars(
        ByVal info As ChamadoAberturaDados
        )
            _info = info
        End Sub

        Private Function AvaliaGravidade(
        ) As RegraMensagemValidacao

            ' The setting is read only when severity is missing, so a filled severity never
            ' triggers the lookup or its load failure.
            If (_info.Decisao.Gravidade Is Nothing) Then

                Dim paramServico As New BOParametroServico
                If Not paramServico.CarregaAK1(
                BOParametroServico.eTiposParametro.GravidadeObrigatoria,
                _codCentral,
                _info.Chamado.CodServico,
                _info.Origem.CodHospital,
                Nothing
                ) Then
                    Return New RegraMensagemValidacao With {
                        .Escopo = "Chamado.CodServico",
                        .Mensagem = String.Format("Não foi possível carregar a parametrização do serviço ({0}).", BOParametroServico.eTiposParametro.GravidadeObrigatoria)
                    }
                End If


                ' A missing value counts as False, meaning severity is optional.
                If (paramServico.ValorBit.GetValueOrDefault(False)) Then
                    Return New RegraMensagemValidacao With {
                    .Escopo = "Decisao.Gravidade",
                    .Mensagem = String.Format("Parâmetro {0}: Gravidade obrigatória para solicitações de transporte deste serviço.", paramServico.Nome)
                    }
                End If

            End If

            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' REGRA: Parametro Servico CodClientePadrao
    ''' Misc 17-003: Paciente
    ''' </summary>
    ''' <remarks></remarks>
    Public Class RegraParametroServico11
        Implements IRegraValidacaoAbertura

        Const TIPO_PARAMETRO As BOParametroServico.eTiposParametro = BOParametroServico.eTiposParametro.CodClientePadrao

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
        ''' This rule fills in data instead of validating it. Its only possible message is a load
        ''' failure.
        ''' </summary>
        Public Function AplicaRegra(
        ByVal info As ChamadoAberturaDados,
        Optional ByVal trans As Object = Nothing
        ) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoAbertura.AplicaRegra

            InicializaVars(info)

            Dim msgEscopo As RegraMensagemValidacao = AvaliaCodCliente()
            If (msgEscopo IsNot Nothing) Then
                Return New List(Of RegraMensagemValidacao) From {msgEscopo}
            End If

            Return Nothing
        End Function

        Private Sub InicializaVars(
        ByVal info As ChamadoAberturaDados
        )
            _info = info
        End Sub

        Private Function AvaliaCodCliente(
        ) As RegraMensagemValidacao

            'SBS-D126
            Dim clienteIdentificado As Boolean = BOParametro.ExtraiValorBoolean(eParametros.UtilizarClienteIdentificado, Nothing, Nothing).GetValueOrDefault(False)
            ' The global flag gates the whole rule. When it is off or missing, the service setting
            ' is not loaded and the client codes are left as they are.
            If clienteIdentificado Then

                Dim paramServico As New BOParametroServico
                If Not paramServico.CarregaAK1(
                BOParametroServico.eTiposParametro.CodClientePadrao,
                _codCentral,
                _info.Chamado.CodServico,
                _info.Origem.CodHospital,
                Nothing
                ) Then
                    Return New RegraMensagemValidacao With {
                        .Escopo = "Chamado.CodServico",
                        .Mensagem = String.Format("Não foi possível carregar a parametrização do serviço ({0}).", BOParametroServico.eTiposParametro.CodClientePadrao)
                    }
                End If

                ' A non-blank default overwrites both the request's and the patient's client code,
                ' even if a code was already entered. A blank default leaves both unchanged.
                If Not String.IsNullOrWhiteSpace(paramServico.ValorString) Then
                    _info.Chamado.CodCliente = paramServico.ValorString
                    _info.Paciente.CodCliente = paramServico.ValorString
                End If

            End If

            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' REGRA: Parametro Servico TipoClientePadrao
    ''' Misc 17-003: Paciente
    ''' </summary>
    ''' <remarks></remarks>
    Public Class RegraParametroServico12
        Implements IRegraValidacaoAbertura

        Const TIPO_PARAMETRO As BOParametroServico.eTiposParametro = BOParametroServico.eTiposParametro.TipoClientePadrao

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
        ''' This rule fills in data instead of validating it. Its only possible message is a load
        ''' failure.
        ''' </summary>
        Public Function AplicaRegra(
        ByVal info As ChamadoAberturaDados,
        Optional ByVal trans As Object = Nothing
        ) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoAbertura.AplicaRegra

            InicializaVars(info)

            Dim msgEscopo As RegraMensagemValidacao = AvaliaTipoCliente()
            If (msgEscopo IsNot Nothing) Then
                Return New List(Of RegraMensagemValidacao) From {msgEscopo}
            End If

            Return Nothing
        End Function

        Private Sub InicializaVars(
        ByVal info As ChamadoAberturaDados
        )
            _info = info
        End Sub

        Private Function AvaliaTipoCliente(
        ) As RegraMensagemValidacao

            'SBS-D126
            Dim clienteIdentificado As Boolean = BOParametro.ExtraiValorBoolean(eParametros.UtilizarClienteIdentificado, Nothing, Nothing).GetValueOrDefault(False)
            ' The same global flag as RegraParametroServico11. When it is off or missing, the
            ' client type is left as it is.
            If clienteIdentificado Then

                Dim paramServico As New BOParametroServico
                If Not paramServico.CarregaAK1(
                BOParametroServico.eTiposParametro.TipoClientePadrao,
                _codCentral,
                _info.Chamado.CodServico,
                _info.Origem.CodHospital,
                Nothing
                ) Then
                    Return New RegraMensagemValidacao With {
                        .Escopo = "Chamado.CodServico",
                        .Mensagem = String.Format("Não foi possível carregar a parametrização do serviço ({0}).", BOParametroServico.eTiposParametro.TipoClientePadrao)
                    }
                End If

                ' Any present value is applied, including 0. Only a missing value leaves the
                ' request's and patient's types unchanged.
                If (paramServico.ValorInt.HasValue) Then
                    _info.Chamado.TipoCliente = paramServico.ValorInt
                    _info.Paciente.TipoCliente = paramServico.ValorInt
                End If

            End If

            Return Nothing
        End Function

    End Class
#End Region

End Namespace
