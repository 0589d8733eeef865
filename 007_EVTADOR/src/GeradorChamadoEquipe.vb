''' <summary>
''' Opens a call on behalf of a team found by its identifier, raising ApplicationException with a
''' readable message at the first check that fails. AbreSolicitacaoEquipe loads the team and checks
''' its per-team parameters, its Situacao and its current event. When the global ServicoUsaCliente
''' parameter is on, it also resolves a client. The private Prepara* functions then build the call,
''' origin, patient and decision from further per-team parameters. The assembled
''' ChamadoAberturaDados is transferred and handed to BOChamado.AbreChamado, whose unsuccessful
''' response becomes an exception.
''' </summary>
Public Class GeradorChamadoEquipe

    Public Shared Sub AbreSolicitacaoEquipe(Identificador As String)

        Try
            Dim eqp As New BOEquipe
            ' The lookup is by CarregaAK2 on the identifier text. A False return stops the run
            ' before any parameter is read.
            If Not eqp.CarregaAK2(Identificador) Then Throw New ApplicationException($"Não foi possível encontrar uma equipe registrada para '{Identificador}'")

            ' Capturar parâmtros da equipe gestora
            Dim pp As New BOParametroEquipe

            ' Verificar se equipe está liberada para abertura de chamados
            If Not pp.CarregaAK1(BOParametroEquipe.eParametrosEquipe.SAPHMovelACAbrirChamado, eqp.CodEquipe) OrElse Not pp.ValorBit.GetValueOrDefault(False) Then
                ' This covers a missing parameter and also one whose ValorBit is Nothing or False,
                ' since GetValueOrDefault(False) treats both as not allowed.
                Throw New ApplicationException("Equipe não está parametrizada para abertura de chamados.")
            End If

            ' Verificar se equipe encontra-se operacional
            If eqp.Situacao <> eSituacaoEquipe.Operacional Then Throw New ApplicationException("Equipe não se encontra operacional.")

            ' Verificar se equipe está disponível
            If eqp.CodEvento IsNot Nothing AndAlso BOEventos.EhEventoDeMissao(eqp.Evento.Evento) Then Throw New ApplicationException("Equipe não está disponível.")

            ' Verificar se equipe possui código de cliente
            Dim cliente As BOCliente = Nothing

            Dim pp2 As New BOParametro
            ' The client lookup runs only when the global parameter loads and its bit is True.
            ' Otherwise cliente stays Nothing and PreparaPaciente keeps the unidentified patient.
            If pp2.CarregaAK1(eParametros.ServicoUsaCliente) AndAlso pp2.ValorBit.GetValueOrDefault(False) Then
                ' pp is reloaded here with the customer-code parameter, replacing the earlier
                ' permission value. Because of this, the Nome shown in both messages is that
                ' parameter's name.
                If Not pp.CarregaAK1(BOParametroEquipe.eParametrosEquipe.SAPHMovelACCodCliente, eqp.CodEquipe) OrElse String.IsNullOrWhiteSpace(pp.ValorString) Then Throw New ApplicationException($"Código do cliente não foi informado na parametrização desta equipe. Entre em contato com o administrador do sistema({pp.Nome}).")
                cliente = New BOCliente
                If Not cliente.CarregaAK1(pp.ValorString) Then Throw New ApplicationException($"Código do cliente não foi encontrado no cadastro de clientes. Entre em contato com o administrador do sistema({pp.Nome}).")
            End If

            ' The initializer runs PreparaChamado, PreparaOrigem and PreparaPaciente in that
            ' order. A configuration error thrown by any of them aborts before any data is
            ' transferred or any call is opened.
            Dim dados As New SuporteOperacoes.Abertura.ChamadoAberturaDados With {.Chamado = PreparaChamado(eqp), .Origem = PreparaOrigem(eqp), .Paciente = PreparaPaciente(cliente)}
            ' The decision is built only after Chamado exists because PreparaDecisao copies
            ' CodUsuario and Gravidade from it.
            dados.Decisao = PreparaDecisao(eqp, dados.Chamado)

            ' Transferindo dados do chamado para o GTM
            dados.TransfereDadosChamado()

            ' Executando abertura de chamado
            Dim resp = BOChamado.AbreChamado(dados)
            If resp.Sucesso = False Then
                ' Only the first message of a failed response is surfaced. An empty or Nothing
                ' Mensagens list falls through to the generic text below.
                If resp.Mensagens?.Count > 0 Then Throw New ApplicationException(resp.Mensagens.First.Mensagem)
                Throw New ApplicationException("Não foi possível abrir o chamado")
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Builds the call record from the team and four required team parameters, plus the optional
    ''' multi-rescue flag. Each required parameter that is invalid throws with that parameter's
    ''' name.
    ''' </summary>
    Private Shared Function PreparaChamado(equipe As BOEquipe) As BOChamado

        Dim bo As New BOChamado

        ' Capturando solicitante
        Dim ppSol As New BOParametroEquipe
        ' The load result is not tested here. The guard below rejects only a ValorInt of Nothing.
        ppSol.CarregaAK1(BOParametroEquipe.eParametrosEquipe.SAPHMovelACTipoSolicitante, equipe.CodEquipe)
        If ppSol.ValorInt Is Nothing Then Throw New ApplicationException($"Problemas na configuração. Entre em contato com o administrador do sistema({ppSol.Nome}).")

        ' Capturando detalhes do solicitante
        Dim solic As New BOSolicitante
        ' The solicitant must both load and be active. An Ativo of Nothing counts as inactive.
        If Not solic.Carrega(ppSol.ValorInt) OrElse Not solic.Ativo.GetValueOrDefault(False) Then Throw New ApplicationException($"Problemas na configuração. Entre em contato com o administrador do sistema({ppSol.Nome}).")

        ' Capturando descrição
        Dim ppDesc As New BOParametroEquipe
        ppDesc.CarregaAK1(BOParametroEquipe.eParametrosEquipe.SAPHMovelACQueixa, equipe.CodEquipe)
        ' An empty or whitespace-only complaint text is rejected.
        If String.IsNullOrWhiteSpace(ppDesc.ValorString) Then Throw New ApplicationException($"Problemas na configuração. Entre em contato com o administrador do sistema({ppDesc.Nome}).")

        ' Capturando gravidade
        Dim ppGrav As New BOParametroEquipe
        ppGrav.CarregaAK1(BOParametroEquipe.eParametrosEquipe.SAPHMovelACGravidade, equipe.CodEquipe)
        ' Severity must lie between 1 and 6 inclusive. For example, a value of 7 fails the upper
        ' test, and 0 fails the lower one.
        If ppGrav.ValorInt Is Nothing OrElse ppGrav.ValorInt < 1 OrElse ppGrav.ValorInt > 6 Then Throw New ApplicationException($"Problemas na configuração. Entre em contato com o administrador do sistema({ppGrav.Nome}).")

        ' Capturando 'multi-socorro'
        Dim ppMS As New BOParametroEquipe
        Dim motivo As eMotivo = eMotivo.Socorro
        ' The motive stays Socorro unless this parameter loads and its bit is True.
        If ppMS.CarregaAK1(BOParametroEquipe.eParametrosEquipe.Multissocorro, equipe.CodEquipe) AndAlso ppMS.ValorBit.GetValueOrDefault(False) Then
            motivo = eMotivo.SocorroMultiplo
        End If

        ' Informações Mandatórias
        bo.SolicitanteNome = equipe.Nome
        bo.CodSolicitante = ppSol.ValorInt
        bo.Telefone = String.Empty
        ' Motivo and MotivoRegistrado get the same value, so the call opens with no difference
        ' between the registered and current motive.
        bo.Motivo = motivo
        bo.MotivoRegistrado = motivo
        ' The call is created directly in Missao situation, with its service taken from the team's
        ' CodServicoApoio.
        bo.Situacao = eSituacaoChamado.Missao
        bo.CodServico = equipe.CodServicoApoio
        bo.CodUsuario = SAPHPBO.Enumeradores.eUsuariosEspeciais.SAPHMovel
        bo.Relacao = eRelacaoChamados.Proprio
        ' Informações de Abertura do Chamado
        bo.Descricao = ppDesc.ValorString
        ' Because of the range check above, this value always lies between 1 and 6.
        bo.Gravidade = ppGrav.ValorInt

        Return bo

    End Function

    ''' <summary>
    ''' Starts from an unidentified patient. When a client is given, its type, code, name and
    ''' CpfCnpj overwrite the patient defaults, including the initial TipoCliente.
    ''' </summary>
    Private Shared Function PreparaPaciente(cliente As BOCliente) As BOPaciente
        Dim BOPac As BOPaciente = BOPaciente.InicializaNaoIdentificado()
        BOPac.TipoCliente = eTipoCliente.Paciente
        BOPac.Ordem = eTipoOrdem.Solicitante
        BOPac.Situacao = eSituacaoPaciente.Aberto
        If cliente IsNot Nothing Then
            BOPac.TipoCliente = cliente.CodTipoCl
            BOPac.CodCliente = cliente.CodCliente
            BOPac.NomeCliente = cliente.Nome
            BOPac.CpfCnpj = cliente.CpfCnpj
        End If
        Return BOPac
    End Function

    ''' <summary>
    ''' Uses the team's base address as the call origin and marks the origin as non-reschedulable,
    ''' with no return trip.
    ''' </summary>
    Private Shared Function PreparaOrigem(equipe As BOEquipe) As BOLocal
        Dim BOLoc As New BOLocal
        With BOLoc
            .CodBairro = equipe.Base.CodBairro
            .Endereco = equipe.Base.Endereco
            .Numeral = equipe.Base.Numeral
            .Referencia = String.Empty

            .SetInfoGPS(equipe.Base.InfoGPS)
            ' The GPS status is set only when SetInfoGPS left InfoGPS filled. Otherwise both GPS
            ' fields are cleared.
            If .InfoGPS IsNot Nothing Then
                .GpsQualidade = eGPSQualidade.Desconhecido
                .GPSSituacao = eGPSSituacao.AtualizadoCadastro
            Else
                .GPSSituacao = Nothing
                .GpsQualidade = Nothing
            End If

            .EquipesReservadas = False
            .LeitoConfirmado = False
            .Reagendavel = False
            .Retornar = elocalRetorno.SemRetorno
        End With

        Return BOLoc
    End Function

    ''' <summary>
    ''' Builds the first decision for the call from three more team parameters. It copies user and
    ''' severity from the prepared call and assigns the requesting team itself.
    ''' </summary>
    Private Shared Function PreparaDecisao(equipe As BOEquipe, chamado As BOChamado) As BODecisao
        Dim decisao As New BODecisao
        Dim tipoSocorro As New BOTipoSocorro

        ' Capturando descrição
        Dim ppDesc As New BOParametroEquipe
        ppDesc.CarregaAK1(BOParametroEquipe.eParametrosEquipe.SAPHMovelACRegulacao, equipe.CodEquipe)
        If String.IsNullOrWhiteSpace(ppDesc.ValorString) Then Throw New ApplicationException($"Problemas na configuração. Entre em contato com o administrador do sistema({ppDesc.Nome}).")

        ' Capturando Tipo de Socorro
        Dim ppTS As New BOParametroEquipe
        ppTS.CarregaAK1(BOParametroEquipe.eParametrosEquipe.SAPHMovelACTipoSocorro, equipe.CodEquipe)
        With ppTS
            ' The rescue type is rejected when its code is Nothing, when it fails to load, or when
            ' neither SelecionarRegTelefone nor SelecionarRegLocal is True.
            If .ValorInt Is Nothing OrElse Not tipoSocorro.Carrega(.ValorInt) _
                OrElse (tipoSocorro.SelecionarRegTelefone.GetValueOrDefault(False) = False And tipoSocorro.SelecionarRegLocal.GetValueOrDefault(False) = False) Then Throw New ApplicationException($"Problemas na configuração. Entre em contato com o administrador do sistema({ppTS.Nome}).")
        End With
        ' A rescue type without CodPai is refused even when every earlier check passed.
        If tipoSocorro.CodPai Is Nothing Then Throw New ApplicationException($"Problemas na configuração. Entre em contato com o administrador do sistema({ppTS.Nome}).")


        ' Capturando o tipo de acionamento
        Dim ppTAC As New BOParametroEquipe
        ppTAC.CarregaAK1(BOParametroEquipe.eParametrosEquipe.SAPHMovelACAcionamento, equipe.CodEquipe)
        ' The activation code must lie between 1 and 3. For example, 4 throws, and 2 is accepted.
        If ppTAC.ValorInt Is Nothing OrElse ppTAC.ValorInt < 1 OrElse ppTAC.ValorInt > 3 Then Throw New ApplicationException($"Problemas na configuração. Entre em contato com o administrador do sistema({ppTAC.Nome}).")

        ' Motivo
        decisao.CodTs = tipoSocorro.CodTs
        decisao.TextoTsCid10 = tipoSocorro.ToString

        decisao.Descricao = ppDesc.ValorString
        ' Every generated decision is a Transportar decision of type Primeira.
        decisao.Decisao = SAPHPBO.Enumeradores.eDecisoes.Transportar
        decisao.TipoDecisao = eTipoDecisao.Primeira
        decisao.CodUsuario = chamado.CodUsuario

        decisao.Medicalizado = False

        decisao.Gravidade = chamado.Gravidade

        decisao.CodigoAcionamento = ppTAC.ValorInt

        ' Atribuindo equipe ao chamado
        decisao.CodEquipe = equipe.CodEquipe
        Return decisao
    End Function

End Class
