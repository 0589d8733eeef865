' Shared helpers for the rest of the program: SMTP mail with an optional footer and attachments,
' Windows Event Log writing with a text-file fallback and a list of suppressed event IDs, one-time
' setup of database connection settings, proxy construction, an activation-key check, age
' arithmetic, list-to-DataTable conversion, decimal trimming and scalar SQL execution.
' InicializaBancos first reads the main connection from the registry and only then runs the
' loaders that read the other connections from parameters. Its _bancosInicializados flag also
' controls EventosExcluidos, so suppressed IDs are only read after the databases are set up. The
' mail settings, footer, event source and DBControl values are shared fields, so every caller in
' the process sees the same configuration.
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Text
Imports Microsoft.Win32
Public Class BOUtil

    Public Enum eModoCarregaCliente
        ClienteSelecionado
        FormCarregado
    End Enum

    ''' <summary>
    ''' Values passed to EventLog.WriteEntry as the entry's event ID, grouped in numeric ranges per
    ''' subsystem. WriteEntry accepts IDs from 0 to 65535, and every member here fits, the largest
    ''' being 62002. Any ID listed in the LogEventosIgnorados parameter is dropped by EventMsg
    ''' before it is written.
    ''' </summary>
    Public Enum eEventID
        ''' <summary>
        ''' Default EventId for the EventMsg overloads that make it optional, so callers that pass
        ''' no ID log under 0.
        ''' </summary>
        Indefinido = 0

        RegistroDecisao = 9000
        LogGravarExcecao = 9100

        AppService_WCFGetIPClientError = 10010
        APPService_EnviarMidia = 10011
        APPService_EnviarDados = 10012
        APPService_BuscarMensagens = 10013
        APPService_ConsultaParametrizacao = 10014
        APPService_ConsultarContingencia = 10015

        APP192Recepcao = 10100

        PABXMonitor_HorarioLocalIncorreto = 10300

        PCR_SVCRegistraDispositivo = 10500
        PCR_SVCConsultaDispositivo = 10501
        PCR_SVCAtualizaRegistroFCM = 10502
        PCR_SVCAceitaPCR = 10503
        PCR_SVCDesistePCR = 10504
        PCR_SVCNoLocalPCR = 10505
        PCR_SVCConfirmaPCR = 10506
        PCR_SVCACaminhoPCR = 10507
        PCR_SVCRecusaPCR = 10508

        PCR_FalhaEnvioNotificacao = 10600

        SAPHGestao_SVCTesteLogin = 11000
        SAPHGestao_SVCConsultaParametrizacao = 11001
        SAPHGestao_SVCConsultaFiltrosEquipes = 11002
        SAPHGestao_SVCConsultaEquipes = 11003
        SAPHGestao_SVCConsultaDetalhesEquipes = 11004
        SAPHGestao_SVCConsultaFilaLigacoes = 11005
        SAPHGestao_SVCConsultaPosicoesAtendimento = 11006
        SAPHGestao_SVCConsultaChamados = 11007
        SAPHGestao_ErroServicoFilaAtendimento = 11008
        SAPHGestao_StatusServicoFilaAtendimento = 11009
        SAPHGestao_SVCTesteCredenciais = 11010
        SAPHGestao_SVCConsultaParametrizacao_V2_15_0 = 11011
        SAPHGestao_SVCConsultaAcessos = 11012
        SAPHGestao_SVCConsultaFiltrosEquipes_V2_15_0 = 11013
        SAPHGestao_SVCConsultaEquipes_V2_15_0 = 11014
        SAPHGestao_SVCConsultaDetalhesEquipes_V2_15_0 = 11015
        SAPHGestao_SVCConsultaFilaLigacoes_V2_15_0 = 11016
        SAPHGestao_SVCConsultaPosicoesAtendimento_V2_15_0 = 11017
        SAPHGestao_SVCConsultaChamados_V2_15_0 = 11018
        SAPHGestao_SVCConsultaDetalhesChamado_V2_15_0 = 11019
        SAPHGestao_SVCConsultaBoletins_V2_15_0 = 11020
        SAPHGestao_SVCDownloadBoletim_V2_15_0 = 11021
        SAPHGestao_SVCConsultaQuantidadeBoletins_V2_15_0 = 11022
        SAPHGestao_SVCRelTotalAtendimentos_V2_15_0 = 11023
        SAPHGestao_SVCRelDecisoes_V2_15_0 = 11024
        SAPHGestao_SVCRelMissoesPorTipoEquipe_V2_15_0 = 11025
        SAPHGestao_SVCRelMissoesPorEquipe_V2_15_0 = 11026
        SAPHGestao_SVCRelMissoesPorMotivo_V2_15_0 = 11027
        SAPHGestao_SVCRelMissoesPorTipoSocorro_V2_15_0 = 11028
        SAPHGestao_SVCRelMissoesPorSexo_V2_15_0 = 11029
        SAPHGestao_SVCRelMissoesPorGravidade_V2_15_0 = 11030
        SAPHGestao_SVCConsultaEquipes_V2_18_0 = 11031
        SAPHGestao_SVCConsultaChamados_V2_18_0 = 11032

        SOSUnimedRecepcao = 20000
        SOSUnimed_ErroNotificacaoAvaliacao = 20501
        SOSUnimed_ErroNotificacaoBoletim = 20502
        SOSUnimed_StatusServicoNotificacao = 20510
        SOSUnimed_StatusServicoFilaAtendimento = 20520
        SOSUnimed_ErroServicoFilaAtendimento = 20521
        SOSUnimed_ConsultaAtendimentoErroPessoa = 20522
        SOSUnimed_ConsultaAtendimentoErroQtdAtendidos = 20523
        SOSUnimed_ConsultaAtendimentoErroSituacao = 20524
        SOSUnimed_SVCAcompanhamentoAtendimento = 20530
        SOSUnimed_SVCConsultaCarteira = 20531
        SOSUnimed_SVCConsultaCidades = 20532
        SOSUnimed_SVCConsultaIndiqueUmAmigo = 20533
        SOSUnimed_SVCConsultaParametrizacao = 20534
        SOSUnimed_SVCConsultaSatisfacaoQuestoes = 20535
        SOSUnimed_SVCConsultaValidadeCarteira = 20536
        SOSUnimed_SVCDownloadBoletim = 20537
        SOSUnimed_SVCDownloadTermo = 20538
        SOSUnimed_SVCEnviarMidia = 20539
        SOSUnimed_SVCLigacaoDuranteAtendimento = 20540
        SOSUnimed_SVCListagemBoletins = 20541
        SOSUnimed_SVCListagemPesquisaSatisfacaoPendentes = 20542
        SOSUnimed_SVCRespostaPesquisaSatisfacao = 20543
        SOSUnimed_SVCSolicitarAtendimento = 20544
        SOSUnimed_WCFGetIPClientError = 20601
        SOSUnimed_SVCGestaoTesteLogin = 20602
        SOSUnimed_SVCGestaoConsultaChamados = 20603
        SOSUnimed_SVCGestaoConsultaDetalhesEquipes = 20604
        SOSUnimed_SVCGestaoConsultaEquipes = 20605
        SOSUnimed_SVCGestaoConsultaFilaLigacoes = 20606
        SOSUnimed_SVCGestaoConsultaFiltrosEquipes = 20607
        SOSUnimed_SVCGestaoConsultaParametrizacao = 20608
        SOSUnimed_SVCGestaoConsultaPosicoesAtendimento = 20609

        MainServiceError = 21000
        SAPHMainService_ErroControlador = 21100
        SAPHMainService_ErroSincronismo = 21101
        SAPHMainService_ErroGeracaoPDF = 21102
        SAPHMainService_ErroEnvioEmail = 21103
        SAPHMainService_Informacao = 21111

        OpTerceirizada_ErroAssociacao = 21200
        OpTerceirizada_ErroObservacao = 21201
        OpTerceirizada_ErroCriacaoChamado = 21202
        OpTerceirizada_ErroAjusteAndamento = 21203

        TRUEChecklist_SVCTesteLogin = 22000
        TRUEChecklist_SVCEquipeIntegrante = 22001
        TRUEChecklist_SVCTermoPendente = 22002
        TRUEChecklist_SVCTermoAceite = 22003
        TRUEChecklist_SVCExistemChecklists = 22004
        TRUEChecklist_SVCChecklistsDisponiveis = 22005
        TRUEChecklist_SVCIniciarChecklist = 22006
        TRUEChecklist_SVCResponderChecklist = 22007
        TRUEChecklist_SVCEnviarMidia = 22008
        TRUEChecklist_SVCAcessoSupervisor = 22009
        TRUEChecklist_SVCListasPainelSupervisao = 22010
        TRUEChecklist_SVCPesquisaSupervisao = 22011
        TRUEChecklist_SVCListaArquivos = 22012
        TRUEChecklist_SVCDownloadArquivo = 22013
        TRUEChecklist_SVCPodeSolucionar = 22014
        TRUEChecklist_SVCSolucionar = 22015

        CercaMensagem = 30000
        CercaInicializacao = 30001
        CercaFinalizacao = 30002
        CercaSinal = 30003
        CercaCache = 30010
        CercaCacheLimpeza = 30011
        CercaAlertaCriado = 30020
        CercaAlertaFinalizado = 30021
        CercaEventoCriado = 30022

        CercaErroInicializacao = 30091
        CercaErroFinalizacao = 30092
        CercaErroSinal = 30093
        CercaErroServico = 30090
        CercaErroMensagem = 30900

        TRUETelephony_ErroLogin = 40229
        TRUETelephony_ErroLogoff = 40230
        TRUETelephony_SocketException = 40231
        TRUETelephony_LogoffBySocketException = 40232
        TRUETelephony_ProcessTerminatedByUnhandledException = 40233
        TRUETelephony_PBXSessionException = 40234

        ''' <summary>
        ''' Lies outside the 40xxx range of the other telephony members, next to the 62001 and 62002
        ''' values at the end of the enum.
        ''' </summary>
        TRUETelephony_SoftPhone = 62000

        TRUETelephony_NumeroAgentesLogadosZero = 40110
        TRUETelephony_NumeroAgentesLogadosMaiorZero = 40111
        TRUETelephony_NumeroAgentesDisponiveisZero = 40112
        TRUETelephony_NumeroAgentesDisponiveisMaiorZero = 40113

        SAPHMovelService_GPSID_NaoEncontrado = 49000
        SAPHMovelService_IP_Nulo = 49001
        SAPHMovelService_IP_Desatualizado = 49002
        SAPHMovelService_IP_Atualizado = 49003
        SAPHMovelService_GCMRegistrationID_Atualizado = 49004
        SAPHMovelService_DataSmartPhoneMaiorQueDataServidor = 49005
        IP_Incorreto = 49006

        SAPHMovelService_Erro_Inicializacao = 49010
        SAPHMovelService_Erro_AtualizacaoParametrosServico = 49011
        SAPHMovelService_Erro_AtualizacaoDadosGPS = 49012
        SAPHMovelService_Erro_AtualizacaoDadosEventos = 49013
        SAPHMovelService_Erro_AtualizacaoParametrosCliente = 49014

        SAPHMovelService_WCF_Erro_Inicializacao = 49020
        SAPHMovelService_WCF_Erro_TesteComunicacao = 49021
        SAPHMovelService_WCF_Erro_Atualizacao = 49022
        SAPHMovelService_WCF_Erro_GravaEvento = 49023
        SAPHMovelService_WCF_Erro_GravaGCMID = 49024
        SAPHMovelService_WCF_Erro_GravaIP = 49025
        SAPHMovelService_WCF_Erro_GravaListaGPS = 49026
        SAPHMovelService_WCF_Erro_GravaDatahoraRecebimentoSmartphone = 49027
        SAPHMovelService_WCF_Erro_GravaDatahoraEnvioSmartphone = 49028
        SAPHMovelService_WCF_Erro_GravaFCMID = 49029
        SAPHMovelService_WCF_Erro_GravaPlaca = 49030
        SAPHMovelService_WCF_ValidaEquipe_GravaPlaca = 49031
        SAPHMovelService_WCF_ValidaPlaca_GravaPlaca = 49032
        SAPHMovelService_WCF_Erro_CarregaPlacasLivres = 49033
        SAPHMovelService_WCF_Erro_CarregaMaterial = 49040
        SAPHMovelService_WCF_Erro_AtualizaCadastros = 49042

        SAPHMovelService_WCF_Erro_GravaMaterialConsumo = 49050
        SAPHMovelService_WCF_Erro_GravaProcedimentoPrescricao = 49060
        SAPHMovelService_WCF_Erro_GravaPrescricao = 49070

        SAPHMovelService_WCF_Erro_ImpressaoCopiaFisica = 49071
        SAPHMovelService_WCF_Erro_ImpressaoEnviarEmail = 49072
        SAPHMovelService_WCF_Erro_ImpressaoProcessaPDF = 49073
        SAPHMovelService_WCF_Erro_BuscaEmailClienteImpressaoBoletim = 49074
        SAPHMovelService_WCF_Erro_RequisicaoImpressao = 49075
        SAPHMovelService_WCF_Erro_ThreadProcessaPDF = 49076
        SAPHMovelService_WCF_Erro_SetaDownloadEfetuado = 49077
        SAPHMovelService_WCF_Erro_ConsultaImpressaoBoletim = 49078
        SAPHMovelService_WCF_Erro_VerificaImpressaoBoletim = 49079

        SAPHMovelService_WCF_Erro_CarregaBoletim = 49100
        SAPHMovelService_WCF_Erro_GravaBoletim = 49110
        SAPHMovelService_WCF_Erro_GravaBoletimTermo = 49111
        SAPHMovelService_WCF_Erro_GravaBoletimIdentificacao = 49112
        SAPHMovelService_WCF_Erro_AbreChamado = 49113

        SAPHMovelService_WCF_IncidentesLocaisDecisao = 49120
        SAPHMovelService_WCF_HospitaisDestinoRemocao = 49121
        SAPHMovelService_WCF_AdicionarPaciente = 49122
        SAPHMovelService_WCF_SegundaDecisao = 49123

        SAPHMovelService_AtualizacaoEquipe = 49150
        SAPHMovelService_GravacaoGPSEquipe = 49151
        SAPHMovelService_AtualizacaoParametrosEquipe = 49152
        SAPHMovelService_TesteComunicacao = 49153
        SAPHMovelService_RecebimentoGPSEquipe = 49154

        SAPHMovel_Notificacao = 49200

        Geocoding_RespostaDesconhecida = 49700

        SAPHGtLocApi_RespostaErro = 49800
        SAPHGtLocApi_LogErro = 49801

        Servico_nao_pode_ser_iniciado_nome_cliente_ausente = 50000
        TRUEGPSUpdater_Status = 50100
        TRUEGPSUpdater_GeocodeFarm_Limite_Diario_Excedido = 50101
        SAPHMonitor_Status = 50130
        TRUEBackupService_Backup_Sucesso = 50140
        TRUEBackupService_Backup_Falha = 50141
        TRUEBackupService_Validacao_Sucesso = 50142
        TRUEBackupService_Validacao_Falha = 50143

        TRUECallRecorder_LinkE1Down = 50150
        TRUECallRecorder_LinkE1UP = 50151
        TRUECallRecorder_LinkE1Oscilacao = 50152
        TRUECallRecorder_EstouroMemoria = 50153
        TRUECallRecorder_ArquivoMudo = 50154
        TRUECallRecorder_Suspeita_Falta_Arquivo = 50155
        TRUECallRecorder_Problemas_Processamento_arquivos = 50156
        TRUECallRecorder_Comunicacao_EBS_Problema = 50157
        TRUECallRecorder_Comunicacao_EBS_OK = 50160
        TRUECallRecorder_Reinicio_Servicos_Khomp = 50158
        TRUECallRecorder_Processamento_OK = 50159
        GPRSServer_Critico = 50200
        GPRSServer_Informacao = 50201
        GPRSServer_Configuracoes = 50202
        GPRSServer_Pacote = 50203
        GPRSServer_ParsePacote = 50204
        GPRSServer_ProblemasPacote = 50205
        GPRSServer_Conexao = 50206
        GPRSServer_sPKAplicativo = 50207
        GPRSServer_Banco = 50208
        GPRSServer_Coordenadas = 50209
        GPRSServer_Evento = 50210
        GPRSServer_URLGuilherme = 50211
        GPRSServer_EnvioSuntech = 50212
        GPRSServer_PacoteSuntech = 50213
        GPRSServer_EnvioCoban = 50214
        GPRSServer_PacoteCoban = 50215
        GPS_BaseIndisponivelOuErro = 50250
        GPS_AtualizacaoNoLocal = 50251
        TORVILIAPesquisaReferencias = 51000
        TORVILIAEncaminhamentos = 51500
        TORVILIARestricoes = 51501
        TORVILIAEncaminhamentosErro = 51502
        TORVILIARestricoesErro = 51503
        TORVILIAIncidentes = 51504
        TORVILIAEmailIncidentes = 51505
        TORVILIAEmailIncidentesErro = 51506
        TORVILIAPesquisaReferenciasBg = 51507
        DWManager_Tabela_Apresentacoes_Remocoes = 60100
        DWManager_Tabela_Fabricantes_Remocoes = 60101
        DWManager_Tabela_Materiais_Fabricantes_Remocoes = 60102
        DWManager_Tabela_Materiais_Insumos_Remocoes = 60103
        DWManager_Tabela_Materiais_Tipos_Composicao_Remocoes = 60104
        DWManager_Tabela_Materiais_Tipos_Primarios_Remocoes = 60105
        DWManager_Tabela_Materiais_Tipos_Remocoes = 60106
        DWManager_Tabela_Procedimentos_Tipos_Remocoes = 60107
        DWManager_Tabela_Unidades_Metricas_Remocoes = 60108
        DWManager_Tabela_Protocolos_Procedimentos_Remocoes = 60109
        DWManager_Tabela_Protocolos_Prescricoes_Remocoes = 60110
        DWManager_Tabela_Estoques_Remocoes = 60111
        DWManager_Tabela_Materiais_Estoques_Remocoes = 60112
        DWManager_Tabela_Checklist_Remocoes = 60113
        DWManager_Tabela_Prescricoes_Remocoes = 60114
        DWManager_Tabela_Prescricoes_Procedimentos_Remocoes = 60115
        DWManager_Tabela_Justificativas_Checagens_Prescricoes_Remocoes = 60116
        DWManager_Tabela_Materiais_Checklist_Remocoes = 60117
        DWManager_Tabela_Procedimentos_Favoritos_Remocoes = 60118
        DWManager_EncaminhamentoAtualizacao = 60119
        DWManager_LoopEncaminhamentos = 60120
        DWManager_LoopEncaminhamentosInfo = 60121
        Materiais_ChecagemAutomaticaConsumo = 60200
        Cliente_ErroInicializacaoProxy = 61000
        Cliente_MovimentacaoEquipes_ErroParametro = 61001
        Cliente_TesteDW = 61002
        Cliente_MarcadorUsuarioLogado = 61003
        Cliente_IntervencionistasLogados = 61004
        Cliente_RegistroDecisaoNaoAtribuida = 61005
        Cliente_PesquisaAbertura = 61006
        Cliente_HospitaisConsultaVagaZero = 61007
        Cliente_ConsultaAnexos = 61008
        Cliente_ConsultaChamadosProntuario = 61009
        Cliente_MonitorSolicitacaoSilencio = 61010
        Cliente_MonitorSolicitacaoPrioridade = 61011
        Cliente_SinalizaRegulacao = 61012
        Cliente_GDI = 61013
        Cliente_AberturaInterrompida = 61014

        EventoGPS_ErroProcessamento = 62001
        EventoGPS_InfoProcessamento = 62002
    End Enum

    ''' <summary>
    ''' Subkey under HKEY_LOCAL_MACHINE that ChaveRegistry opens read-only. InicializaBancos reads
    ''' the DBConn and DBPassword values from it.
    ''' </summary>
    Private Const CaminhoRegistry As String = "SOFTWARE\TRUE Information Technology\SAPH"

    ''' <summary>
    ''' Win32 IsWindow declared for callers: returns True when the handle identifies an existing
    ''' window.
    ''' </summary>
    Public Declare Function IsWindow Lib "user32.dll" (ByVal hWnd As System.IntPtr) As Boolean

    ''' <summary>
    ''' Plain-text mail with no attachments. returnMessage is False, so a failure is only written to
    ''' the event log and the caller never sees it.
    ''' </summary>
    Public Shared Sub SendMail(sFrom As String, sTo As String, sCC As String, sBCC As String, sTitulo As String, sBody As String)
        SendMail(sFrom, sTo, sCC, sBCC, sTitulo, sBody, False, New String() {}, Nothing, False)
    End Sub

    ''' <summary>
    ''' Passes returnMessage True to the full overload so that a failure is rethrown, then caught
    ''' here and turned into a result. The Boolean is True on success; on failure the string holds
    ''' the complete exception text, including the stack trace, rather than only the message.
    ''' </summary>
    Public Shared Function SendMail(sFrom As String, sTo As String, sCC As String, sBCC As String, sTitulo As String, sBody As String, anexos() As BOUtil.ArquivoAnexo, returnMessage As Boolean) As Tuple(Of Boolean, String)
        Dim retorno As Tuple(Of Boolean, String)
        Try
            SendMail(sFrom, sTo, sCC, sBCC, sTitulo, sBody, False, New String() {}, anexos, True)
            retorno = New Tuple(Of Boolean, String)(True, "Sucesso no envio do e-mail.")
        Catch ex As Exception
            retorno = New Tuple(Of Boolean, String)(False, String.Format("SendMail Erro: {0}", ex.ToString()))
        End Try
        Return retorno
    End Function

    ''' <summary>
    ''' Same as the first overload but lets the caller choose an HTML body.
    ''' </summary>
    Public Shared Sub SendMail(sFrom As String, sTo As String, sCC As String, sBCC As String, sTitulo As String, sBody As String, IsHTML As Boolean)
        SendMail(sFrom, sTo, sCC, sBCC, sTitulo, sBody, IsHTML, New String() {}, Nothing, False)
    End Sub

    ''' <summary>
    ''' Wraps the single path in an array. An empty or Nothing path is skipped by the attachment
    ''' loop, because VB treats Nothing as equal to "".
    ''' </summary>
    Public Shared Sub SendMail(sFrom As String, sTo As String, sCC As String, sBCC As String, sTitulo As String, sBody As String, IsHTML As Boolean, sFile As String)
        SendMail(sFrom, sTo, sCC, sBCC, sTitulo, sBody, IsHTML, New String() {sFile}, Nothing, False)
    End Sub


    ''' <summary>
    ''' Core sender that every other SendMail overload calls. Host, port, SSL and credentials come
    ''' from the shared Mail* fields, so those must be set before the first send. Any failure is
    ''' logged; it reaches the caller only when returnMessage is True.
    ''' </summary>
    Public Shared Sub SendMail(sFrom As String, sTo As String, sCC As String, sBCC As String, sTitulo As String, sBody As String, IsHTML As Boolean, saFiles As String(), Optional anexos() As BOUtil.ArquivoAnexo = Nothing, Optional returnMessage As Boolean = False)
        'Envia e-mail do grupo de suporte para o usuário
        Dim sAux As String
        Dim oMail As System.Net.Mail.MailMessage = Nothing
        Dim smtp As System.Net.Mail.SmtpClient = Nothing

        Try

            ' Checked before any disposable object exists. The exception is caught by this
            ' method's own Catch, so with returnMessage False an empty recipient is only logged.
            If String.IsNullOrEmpty(sTo) Then
                Throw New System.ApplicationException("O destinatário do e-mail é um campo obrigatório! Envio do e-mail cancelado.")
            End If

            ' sTo goes straight to the MailMessage constructor, which accepts a comma-separated
            ' list; semicolon conversion below applies only to CC and BCC.
            oMail = New System.Net.Mail.MailMessage(sFrom, sTo)
            oMail.Subject = sTitulo

            ' Lets callers separate CC and BCC addresses with either ';' or ','; both are
            ' normalised to commas before splitting.
            If sCC IsNot Nothing Then sCC = sCC.Replace(";", ",")
            If sBCC IsNot Nothing Then sBCC = sBCC.Replace(";", ",")

            If sCC IsNot Nothing AndAlso sCC.Length > 0 Then
                ' Empty pieces from doubled or trailing separators are skipped. For example
                ' "a@x;;b@x;" becomes "a@x,,b@x," and splits into four pieces, of which two are
                ' added.
                For Each sEmail As String In sCC.Split(",")
                    If Not String.IsNullOrEmpty(sEmail) Then
                        oMail.CC.Add(sEmail)
                    End If
                Next
            End If

            If sBCC IsNot Nothing AndAlso sBCC.Length > 0 Then
                For Each sEmail As String In sBCC.Split(",")
                    If Not String.IsNullOrEmpty(sEmail) Then
                        oMail.Bcc.Add(sEmail)
                    End If
                Next
            End If

            ' The footer is appended only when MailRodape has visible text. HTML bodies get two
            ' <BR> tags and an italic footer; plain bodies get two line breaks.
            If Not String.IsNullOrWhiteSpace(MailRodape) Then
                If IsHTML Then
                    sBody = String.Format("{0}<BR><BR><I>{1}</I>", sBody, MailRodape)
                Else
                    sBody = String.Format("{0}{1}{1}{2}", sBody, vbNewLine, MailRodape)
                End If
            End If

            oMail.Body = sBody
            oMail.IsBodyHtml = IsHTML

            ' Each path is opened as a file attachment here, so a missing file throws at this
            ' point and no mail is sent.
            If saFiles IsNot Nothing Then
                For Each sAux In saFiles
                    If sAux <> "" Then oMail.Attachments.Add(New System.Net.Mail.Attachment(sAux))
                Next
            End If

            ' In-memory attachments: each byte array is wrapped in a MemoryStream and Nome becomes
            ' the attachment's file name. These streams are released when oMail is disposed in the
            ' Finally block.
            If anexos IsNot Nothing Then
                For Each anexo As BOUtil.ArquivoAnexo In anexos
                    oMail.Attachments.Add(New System.Net.Mail.Attachment(New System.IO.MemoryStream(anexo.Conteudo), anexo.Nome))
                Next
            End If

            ' A new client is built for every message from the current shared settings, so a
            ' change to any Mail* field applies to the next send.
            smtp = New System.Net.Mail.SmtpClient
            smtp.Host = MailSMTPHost
            smtp.EnableSsl = MailEnableSSL
            ' Credentials are always assigned, even when MailUser is empty, so the server is
            ' always offered a user name and password.
            smtp.Credentials = New System.Net.NetworkCredential(MailUser, MailPassword, MailDomain)
            smtp.Port = MailSMTPPort
            smtp.Send(oMail)
        Catch ex As Exception
            ' Only ex.Message is logged, under the raw event ID 35, whatever the value of
            ' returnMessage.
            EventMsg(String.Format("SendMail Erro: {0}", ex.Message), EventLogEntryType.Error, CType(35, eEventID))
            ' With returnMessage False the caller carries on as if the mail had been sent; the log
            ' entry is the only trace of the failure.
            If returnMessage Then
                Throw ex
            End If
        Finally
            ' Runs on success and on failure, releasing the message with its attachment streams
            ' and the SMTP client.
            If oMail IsNot Nothing Then oMail.Dispose()
            If smtp IsNot Nothing Then smtp.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Process-wide SMTP settings read by every send. They keep these initial values until some
    ''' caller overwrites them.
    ''' </summary>
    Public Shared MailUser As String = "GestaoDeServicos"
    Public Shared MailPassword As String = "<SENHA_SMTP>"
    Public Shared MailDomain As String = ""
    Public Shared MailSMTPHost As String = "smtp.servidor.example"
    Public Shared MailSMTPPort As Integer = 587
    Public Shared MailEnableSSL As Boolean = False

    ''' <summary>
    ''' Empty by default, which means mail bodies are sent with no footer.
    ''' </summary>
    Public Shared MailRodape As String = String.Empty

    ''' <summary>
    ''' Source name used by the EventMsg overloads that take no explicit source. It is registered
    ''' under the Application log on first use.
    ''' </summary>
    Public Shared EventSource As String = "EVTADOR"

    ''' <summary>
    ''' Cached list of suppressed event IDs. Nothing means it has not been loaded yet, or the last
    ''' load failed.
    ''' </summary>
    Private Shared _EventosExcluidos As List(Of Integer)
    ''' <summary>
    ''' Loads once, after InicializaBancos has succeeded, from the LogEventosIgnorados parameter: a
    ''' semicolon-separated list in which non-numeric items are skipped, so "9000;abc;30003" gives
    ''' 9000 and 30003. Before initialisation it returns a new empty list without caching it, so the
    ''' real load happens on the first read afterwards. If the parameter is missing, an empty list
    ''' is cached. An exception clears the cache so the next read tries again.
    ''' </summary>
    Public Shared ReadOnly Property EventosExcluidos As List(Of Integer)
        Get
            Try
                If _EventosExcluidos Is Nothing Then
                    If BOUtil._bancosInicializados Then
                        _EventosExcluidos = New List(Of Integer)

                        Dim oParametro As New BOParametro
                        If oParametro.CarregaAK1(eParametros.LogEventosIgnorados, Nothing, Nothing) Then
                            Dim eventoIgnorado As Integer
                            For Each eventoIgnoradoString In oParametro.ValorString.Split(";")
                                If Integer.TryParse(eventoIgnoradoString, eventoIgnorado) Then
                                    _EventosExcluidos.Add(eventoIgnorado)
                                End If
                            Next
                        End If
                    Else
                        ' Not stored in _EventosExcluidos, so a read before the databases are set
                        ' up does not block the later load.
                        Return New List(Of Integer)
                    End If
                End If
                Return _EventosExcluidos
            Catch ex As Exception
                _EventosExcluidos = Nothing
                Return New List(Of Integer)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Writes to the Application log under EventSource. It never throws: any failure, including a
    ''' Nothing message, writes a text file next to the executing assembly instead.
    ''' </summary>
    Public Shared Sub EventMsg(sMsg As String, nType As System.Diagnostics.EventLogEntryType, Optional EventId As eEventID = eEventID.Indefinido)
        Try
            Dim sLog As String = "Application"

            ' Messages longer than 32000 characters are cut to their first 5120 characters plus a
            ' marker. For example, a 40000-character message is logged as the prefix, 5120
            ' characters and "...".
            If sMsg.Length > 32000 Then
                sMsg = String.Format("Mensagem truncada em 5 Kb='{0}...'", sMsg.Substring(0, 5120))
            End If

            ' Registers the source under the Application log the first time it is missing. If that
            ' fails, the Catch below writes the text-file fallback.
            If Not EventLog.SourceExists(EventSource) Then EventLog.CreateEventSource(New EventSourceCreationData(EventSource, sLog) With {.MachineName = "."})
            ' Checked after the source exists. On the first call after InicializaBancos, this read
            ' triggers the parameter load described at EventosExcluidos.
            If EventosExcluidos.Contains(EventId) Then
                Exit Sub
            End If
            ' A new EventLog is opened for each entry and closed straight away, so no handle is
            ' kept between calls.
            Dim evLog As New System.Diagnostics.EventLog With {.Log = sLog, .Source = EventSource}
            evLog.WriteEntry(sMsg, nType, EventId)
            evLog.Close()
            evLog.Dispose()
        Catch ex As Exception
            ' Fallback record with the message, type, ID, source and exception. The file name uses
            ' unpadded date parts and ';' between hour, minute and second, and WriteAllText
            ' overwrites, so two failures in the same second keep only the second one.
            Try
                Dim texto As New Text.StringBuilder
                texto.AppendFormat("Msg='{0}...'", sMsg)
                texto.AppendLine()
                texto.AppendFormat("Type='{0}'", nType.ToString)
                texto.AppendLine()
                texto.AppendFormat("EventId='{0}'", EventId)
                texto.AppendLine()
                texto.AppendFormat("EventSource='{0}'", EventSource)
                texto.AppendLine()
                texto.AppendFormat("Exception='{0}'", ex.ToString)
                System.IO.File.WriteAllText(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location), String.Format("LogErro {0}.{1}.{2} {3};{4};{5}.txt", Date.Now.Year, Date.Now.Month, Date.Now.Day, Date.Now.Hour, Date.Now.Minute, Date.Now.Second)), texto.ToString)
            Catch ex2 As Exception

            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Error entries log the full ToString (type, message and stack trace); every other entry type
    ''' logs only Message. Both paths go through the string overload above.
    ''' </summary>
    Public Shared Sub EventMsg(pEx As System.Exception, nType As System.Diagnostics.EventLogEntryType, Optional EventId As eEventID = eEventID.Indefinido)
        Try

            If nType = EventLogEntryType.Error Then
                EventMsg(pEx.ToString, nType, EventId)
            Else
                EventMsg(pEx.Message, nType, EventId)
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Like the first string overload, but writes to the given log and source. If the source is
    ''' already registered under a different log, it is removed and registered again under sLog.
    ''' </summary>
    Public Shared Sub EventMsg(sMsg As String, nType As System.Diagnostics.EventLogEntryType, EventId As eEventID, sLog As String, sSource As String)
        Try

            ' Same truncation rule as the first overload: more than 32000 characters becomes the
            ' marker plus the first 5120 characters.
            If sMsg.Length > 32000 Then
                sMsg = String.Format("Mensagem truncada em 5 Kb='{0}...'", sMsg.Substring(0, 5120))
            End If

            Try

                ' Registration problems are printed to the console only; writing is still
                ' attempted below, and if that also fails the text-file fallback takes over.
                If Not EventLog.SourceExists(sSource) Then
                    EventLog.CreateEventSource(New EventSourceCreationData(sSource, sLog) With {.MachineName = "."})

                ElseIf EventLog.LogNameFromSourceName(sSource, ".") <> sLog Then
                    EventLog.DeleteEventSource(sSource)
                    Dim oCreationData As New EventSourceCreationData(sSource, sLog)
                    oCreationData.MachineName = "."
                    EventLog.CreateEventSource(sSource, sLog)

                End If

            Catch exU As System.Exception
                Console.WriteLine(exU.ToString)
            End Try

            ' Suppressed IDs are dropped here too, whatever log or source was requested.
            If EventosExcluidos.Contains(EventId) Then
                Exit Sub
            End If
            Dim evLog As New System.Diagnostics.EventLog With {.Log = sLog, .Source = sSource}
            evLog.WriteEntry(sMsg, nType, EventId)
            evLog.Close()
            evLog.Dispose()
        Catch ex As Exception
            Try
                ' Same fallback file as the first overload, but without the EventSource line.
                Dim texto As New Text.StringBuilder
                texto.AppendFormat("Msg='{0}...'", sMsg)
                texto.AppendLine()
                texto.AppendFormat("Type='{0}'", nType.ToString)
                texto.AppendLine()
                texto.AppendFormat("EventId='{0}'", EventId)
                texto.AppendLine()
                texto.AppendFormat("Exception='{0}'", ex.ToString)
                System.IO.File.WriteAllText(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location), String.Format("LogErro {0}.{1}.{2} {3};{4};{5}.txt", Date.Now.Year, Date.Now.Month, Date.Now.Day, Date.Now.Hour, Date.Now.Minute, Date.Now.Second)), texto.ToString)
            Catch ex2 As Exception

            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Set only after every step of InicializaBancos succeeds. A failure leaves it False, so the
    ''' next call runs the whole sequence again, and EventosExcluidos keeps returning empty lists.
    ''' </summary>
    Private Shared _bancosInicializados As Boolean = False
    ''' <summary>
    ''' Runs at most once per process. The main connection comes from the registry and the others
    ''' from parameters. With usarSAPHDB False, only the main and TEL connections are set up.
    ''' </summary>
    Public Shared Sub InicializaBancos(Optional usarSAPHDB As Boolean = True)
        Try
            If Not _bancosInicializados Then
                ' ChaveRegistry throws when the key cannot be opened, and that exception is
                ' wrapped by the Catch below like any other failure.
                Dim regSAPH As RegistryKey = ChaveRegistry()
                ' Checked in order, each with its own message: DBConn missing, DBConn empty,
                ' DBPassword missing, DBPassword empty.
                If regSAPH.GetValue("DBConn") Is Nothing Then
                    Throw New System.ApplicationException(String.Format("A chave DBConn não existe ou não está acessível."))
                ElseIf String.IsNullOrEmpty(regSAPH.GetValue("DBConn").ToString) Then
                    Throw New System.ApplicationException(String.Format("A chave DBConn não possui valor."))
                ElseIf regSAPH.GetValue("DBPassword") Is Nothing Then
                    Throw New System.ApplicationException(String.Format("A chave DBPassword não existe ou não está acessível."))
                ElseIf String.IsNullOrEmpty(regSAPH.GetValue("DBPassword").ToString) Then
                    Throw New System.ApplicationException(String.Format("A chave DBPassword não possui valor."))

                End If

                ' The main connection string is stored as read; the password is passed through
                ' BOSeguranca.Decodifica before it is stored.
                DBControl.ConnectionString = regSAPH.GetValue("DBConn", String.Empty)
                DBControl.Password = EVTADOR.BOSeguranca.Decodifica(regSAPH.GetValue("DBPassword", String.Empty))

                ' Requesting and at once releasing a production connection checks the registry
                ' settings before any parameter is read through them.
                Dim cnProtocolo As SqlClient.SqlConnection = DBControl.GetDBConnection(eDatabases.Producao)
                DBControl.ReleaseDBConnection(cnProtocolo)
                cnProtocolo = Nothing
                ' TEL is loaded even when usarSAPHDB is False; the loaders below run only when it
                ' is True.
                InicializaTEL()
                If usarSAPHDB Then
                    InicializaDW()
                    InicializaGPS()
                    InicializaATI()
                    InicializaMAT()
                    InicializaCHK()
                    InicializaBeneficiarioOracle()
                End If
                _bancosInicializados = True

            End If
        Catch ex As Exception
            ' Adds a prefix to the inner message and keeps the original exception as
            ' InnerException, so registry, connection and loader errors all reach callers as
            ' ApplicationException.
            Throw New System.ApplicationException(String.Format("Problemas na carga dos parâmetros de banco de dados: {0}", ex.Message), ex)
        End Try
    End Sub
    ''' <summary>
    ''' Inicializa banco de dados de faturamento
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub InicializaDW()
        ' Both parameters must load and be non-blank. Otherwise the DW settings in DBControl are
        ' left as they were, without error.
        Dim oParametroDW As New BOParametro
        Dim oParametroDWPw As New BOParametro

        If oParametroDW.CarregaAK1(eParametros.DBConnDW, Nothing, Nothing) Then
            If Not String.IsNullOrWhiteSpace(oParametroDW.ValorString) Then
                If oParametroDWPw.CarregaAK1(eParametros.DBPasswordDW, Nothing, Nothing) Then
                    If Not String.IsNullOrWhiteSpace(oParametroDWPw.ValorString) Then
                        DBControl.ConnectionStringDW = oParametroDW.ValorString
                        DBControl.PasswordDW = BOSeguranca.Decodifica(oParametroDWPw.ValorString)
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Inicializa banco de dados de gravação de GPS
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub InicializaGPS()
        ' Same pattern as the DW loader: the connection and password parameters must both be
        ' present and non-blank before the GPS settings are changed, and the password is decoded
        ' first.
        Dim oParametroGPS As New BOParametro
        Dim oParametroGPSPw As New BOParametro

        If oParametroGPS.CarregaAK1(eParametros.DBConnGPS, Nothing, Nothing) Then
            If Not String.IsNullOrWhiteSpace(oParametroGPS.ValorString) Then
                If oParametroGPSPw.CarregaAK1(eParametros.DBPasswordGPS, Nothing, Nothing) Then
                    If Not String.IsNullOrWhiteSpace(oParametroGPSPw.ValorString) Then
                        DBControl.ConnectionStringGPS = oParametroGPS.ValorString
                        DBControl.PasswordGPS = BOSeguranca.Decodifica(oParametroGPSPw.ValorString)
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Inicializa banco de dados de auto avaliação do GTL
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub InicializaATI()
        ' The ATI settings change only when both parameters load with visible text; otherwise they
        ' stay as they were.
        Dim oParametroATI As New BOParametro
        Dim oParametroATIPw As New BOParametro

        If oParametroATI.CarregaAK1(eParametros.DBConnATI, Nothing, Nothing) Then
            If Not String.IsNullOrWhiteSpace(oParametroATI.ValorString) Then

                If oParametroATIPw.CarregaAK1(eParametros.DBPasswordATI, Nothing, Nothing) Then
                    If Not String.IsNullOrWhiteSpace(oParametroATIPw.ValorString) Then

                        DBControl.ConnectionStringATI = oParametroATI.ValorString
                        DBControl.PasswordATI = oParametroATIPw.ValorString

                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Called by InicializaBancos whatever usarSAPHDB is. The pair must be complete and non-blank,
    ''' and the decoded password is stored in PasswordTEL.
    ''' </summary>
    Private Shared Sub InicializaTEL()
        Dim oParametroTEL As New BOParametro
        Dim oParametroTELPw As New BOParametro

        If oParametroTEL.CarregaAK1(eParametros.DBConnTEL, Nothing, Nothing) Then
            If Not String.IsNullOrWhiteSpace(oParametroTEL.ValorString) Then

                If oParametroTELPw.CarregaAK1(eParametros.DBPasswordTEL, Nothing, Nothing) Then
                    If Not String.IsNullOrWhiteSpace(oParametroTELPw.ValorString) Then

                        DBControl.ConnectionStringTEL = oParametroTEL.ValorString
                        DBControl.PasswordTEL = BOSeguranca.Decodifica(oParametroTELPw.ValorString)

                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills DBControlOLEDB rather than DBControl, and only when both parameters load with visible
    ''' text.
    ''' </summary>
    Private Shared Sub InicializaBeneficiarioOracle()
        Dim oParametroBEN As New BOParametro
        Dim oParametroBENPw As New BOParametro

        If oParametroBEN.CarregaAK1(eParametros.DBConnBeneficiarioOracle, Nothing, Nothing) Then
            If Not String.IsNullOrWhiteSpace(oParametroBEN.ValorString) Then

                If oParametroBENPw.CarregaAK1(eParametros.DBPasswordBenecificiarioOracle, Nothing, Nothing) Then
                    If Not String.IsNullOrWhiteSpace(oParametroBENPw.ValorString) Then

                        DBControlOLEDB.ConnectionString = oParametroBEN.ValorString
                        DBControlOLEDB.Password = oParametroBENPw.ValorString

                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same all-or-nothing rule for the MAT pair; the password is decoded before it is stored.
    ''' </summary>
    Private Shared Sub InicializaMAT()
        Dim oParametroMAT As New BOParametro
        Dim oParametroMATPw As New BOParametro

        If oParametroMAT.CarregaAK1(eParametros.DBConnMAT, Nothing, Nothing) Then
            If Not String.IsNullOrWhiteSpace(oParametroMAT.ValorString) Then

                If oParametroMATPw.CarregaAK1(eParametros.DBPasswordMAT, Nothing, Nothing) Then
                    If Not String.IsNullOrWhiteSpace(oParametroMATPw.ValorString) Then

                        DBControl.ConnectionStringMAT = oParametroMAT.ValorString
                        DBControl.PasswordMAT = BOSeguranca.Decodifica(oParametroMATPw.ValorString)

                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same all-or-nothing rule for the CHK pair; the password is decoded before it is stored.
    ''' </summary>
    Private Shared Sub InicializaCHK()
        Dim oParametroCHK As New BOParametro
        Dim oParametroCHKPw As New BOParametro

        If oParametroCHK.CarregaAK1(eParametros.DBConnCHK, Nothing, Nothing) Then
            If Not String.IsNullOrWhiteSpace(oParametroCHK.ValorString) Then

                If oParametroCHKPw.CarregaAK1(eParametros.DBPasswordCHK, Nothing, Nothing) Then
                    If Not String.IsNullOrWhiteSpace(oParametroCHKPw.ValorString) Then

                        DBControl.ConnectionStringCHK = oParametroCHK.ValorString
                        DBControl.PasswordCHK = BOSeguranca.Decodifica(oParametroCHKPw.ValorString)

                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a proxy for a station. Each of the four settings is looked up first for Estacao, then
    ''' for the empty station as a global default, and stays empty when neither exists. The one
    ''' BOParametroEstacao object is reloaded by every lookup.
    ''' </summary>
    Public Shared Function CarregaProxy(Estacao As String) As System.Net.IWebProxy
        Dim oParametro As New BOParametroEstacao
        Dim sProxyUser As String = String.Empty
        Dim sProxyPass As String = String.Empty
        Dim sDomain As String = String.Empty
        Dim sProxy As String = String.Empty

        ' The global lookup runs only when the station-specific one returns False.
        If oParametro.CarregaAK1(eParametros.ProxyUser, Estacao, Nothing) Then
            sProxyUser = oParametro.ValorString
        ElseIf oParametro.CarregaAK1(eParametros.ProxyUser, String.Empty, Nothing) Then
            sProxyUser = oParametro.ValorString
        End If

        If oParametro.CarregaAK1(eParametros.ProxyPassword, Estacao, Nothing) Then
            sProxyPass = oParametro.ValorString
        ElseIf oParametro.CarregaAK1(eParametros.ProxyPassword, String.Empty, Nothing) Then
            sProxyPass = oParametro.ValorString
        End If

        If oParametro.CarregaAK1(eParametros.ProxyDomain, Estacao, Nothing) Then
            sDomain = oParametro.ValorString
        ElseIf oParametro.CarregaAK1(eParametros.ProxyDomain, String.Empty, Nothing) Then
            sDomain = oParametro.ValorString
        End If

        If oParametro.CarregaAK1(eParametros.Proxy, Estacao, Nothing) Then
            sProxy = oParametro.ValorString
        ElseIf oParametro.CarregaAK1(eParametros.Proxy, String.Empty, Nothing) Then
            sProxy = oParametro.ValorString
        End If

        Dim oProxyManager As System.Net.IWebProxy
        ' With no proxy configured, the shared default web proxy is returned, and the credentials
        ' assigned below are set on that shared object.
        If String.IsNullOrWhiteSpace(sProxy) Then
            oProxyManager = System.Net.WebRequest.DefaultWebProxy
        Else
            oProxyManager = New System.Net.WebProxy(New Uri(sProxy))
        End If

        ' No user means the current Windows credentials. A user without a domain gets a two-part
        ' credential; a user with a domain gets a three-part one.
        If String.IsNullOrWhiteSpace(sProxyUser) Then
            oProxyManager.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials
        ElseIf String.IsNullOrWhiteSpace(sDomain) Then
            oProxyManager.Credentials = New System.Net.NetworkCredential(sProxyUser, sProxyPass)
        Else
            oProxyManager.Credentials = New System.Net.NetworkCredential(sProxyUser, sProxyPass, sDomain)

        End If
        Return oProxyManager
    End Function

    ''' <summary>
    ''' Opens the SAPH key read-only. Both an open failure and a missing key are reported as
    ''' ApplicationException with the full HKLM path, so callers never receive Nothing.
    ''' </summary>
    Public Shared Function ChaveRegistry() As Microsoft.Win32.RegistryKey
        Try
            ChaveRegistry = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(CaminhoRegistry, False)
        Catch ex As Exception
            Throw New System.ApplicationException(String.Format("Erro na leitura do registro do sistema, chave HKLM\{0}: {1}", CaminhoRegistry, ex.Message), ex)
        End Try

        ' OpenSubKey returns Nothing rather than throwing when the key does not exist, which is
        ' why this separate check is needed.
        If ChaveRegistry Is Nothing Then
            Throw New System.ApplicationException(String.Format("A chave HKLM\{0} não existe ou não está acessível.", CaminhoRegistry))
        End If

    End Function

    ''' <summary>
    ''' Returns the whole days left until the expiry date stored in the encrypted activation key, or
    ''' -1 when the parameter is missing, cannot be decrypted or fails the format check. Unexpected
    ''' errors are logged before returning -1; decryption failures are not.
    ''' </summary>
    Public Shared Function Valida() As Integer
        Try

            Dim oCentral As New BOCentral
            Dim oParametro As New BOParametro
            Dim chaveSaida As String = String.Empty

            Dim dataValidade As Date
            Dim saldo As Integer = 99999

            If oParametro.CarregaAK1(eParametros.ChaveAtivacao, Nothing, Nothing) Then
                Try
                    Dim oCriptografy As New Cryptography
                    oCriptografy.SetPassword = "<CHAVE_CRIPTOGRAFIA>"
                    chaveSaida = oCriptografy.DecryptString(oParametro.ValorString)
                Catch ex As Exception
                    Return -1
                End Try

                ' Loads the default central so that its Nome can be compared with the start of the
                ' decrypted key.
                oCentral.CarregaPadrao(Nothing)

                ' The last '-' must sit exactly 11 characters from the end, leaving 10 characters
                ' for the date. For example, a 25-character key with its last '-' at index 14
                ' passes (25 - 11 = 14).
                If (chaveSaida.StartsWith(oCentral.Nome) AndAlso chaveSaida.LastIndexOf("-") = chaveSaida.Length - 11) Then
                    ' Parsed with the current culture, so the 10 characters must be in a date
                    ' format that culture accepts.
                    dataValidade = Date.Parse(chaveSaida.Substring(chaveSaida.LastIndexOf("-") + 1))
                    ' TotalDays is a Double, and assigning it to Integer rounds it: 12.6 days left
                    ' gives 13. An expired key gives a negative number.
                    saldo = dataValidade.Subtract(Now).TotalDays
                Else

                    Return -1

                End If

                Return saldo

            Else

                Return -1

            End If

        Catch ex As Exception
            EventMsg(ex, EventLogEntryType.Error)
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Função que calcula a idade em ANOS de acordo com a data informada
    ''' </summary>
    ''' <param name="ldate">Data de Nascimento para cálculo</param>
    ''' <returns>Integer - numero de anos</returns>
    ''' <remarks></remarks>
    Public Shared Function fnCalculaIdade(ByVal ldate As String) As Integer
        ' CDate parses with the current culture and throws InvalidCastException for text it cannot
        ' read as a date.
        Dim ddate As Date
        Dim difYY As Integer
        ddate = CDate(ldate)
        ' The plain year difference is one too high until this year's birthday arrives. Born month
        ' 8 day 20 with today month 8 day 10, the check below removes one year.
        difYY = System.DateTime.Now.Year - ddate.Year

        ' For a birth date of 29 February in a non-leap year, the 28th still counts as before the
        ' birthday and 1 March as after it.
        If System.DateTime.Now.Month < ddate.Month Or
            (System.DateTime.Now.Month = ddate.Month And
            System.DateTime.Now.Day < ddate.Day) Then

            difYY = difYY - 1
        End If

        Return difYY ' retornamos a idade em anos
    End Function

    ''' <summary>
    ''' Função que calcula a idade de acordo com o parametro informado do intervalo(Dia/Mês/Ano)
    ''' </summary>
    ''' <param name="IdadeEm">Retorno da função: 0-Dias | 1-Meses | 2-Anos</param>
    ''' <param name="datanascimento">Data de Nascimento para cálculo</param>
    ''' <returns>Integer - numero de datas conforme IdadeEm (Dia/Mês/Ano)</returns>
    ''' <remarks></remarks>
    Public Shared Function fnCalculaIdade(ByVal IdadeEm As eIdadeEm, datanascimento As Date) As Integer

        ' The time of day is part of the difference, so Dias counts whole elapsed days up to this
        ' moment.
        Dim dDatadata As TimeSpan = Now - datanascimento

        If IdadeEm = eIdadeEm.Dias Then
            Return dDatadata.Days
        ElseIf IdadeEm = eIdadeEm.Meses Then

            ' This counts whole months since the last birthday month, taking one off while the
            ' birth day of the month is not yet reached. With the day reached, birth month 3 with
            ' current month 7 gives 4; birth month 9 with month 7 gives 12 - 2 = 10.
            If datanascimento.Month < Now.Month Then
                Return Now.Month - datanascimento.Month - If(Now.Day < datanascimento.Day, 1, 0)
            ElseIf datanascimento.Month = Now.Month Then
                ' Same month with the birth day already reached means a birthday this month, so no
                ' months have passed since it.
                If datanascimento.Day = Now.Day Or datanascimento.Day < Now.Day Then  'Deu um aniversario
                    Return 0
                Else
                    ' Same month but the day not yet reached: the last birthday was a year ago, so
                    ' 11 whole months.
                    Return 11
                End If
            Else
                ' Birth month after the current month. With the day not yet reached, birth month 9
                ' day 20 and today month 7 day 10 give 12 - 2 - 1 = 9.
                Return 12 - (datanascimento.Month - Now.Month) - If(Now.Day < datanascimento.Day, 1, 0)
            End If
        ElseIf IdadeEm = eIdadeEm.Anos Then

            ' Same rule as the string overload: subtract one year while this year's birthday has
            ' not arrived.
            Dim difYY As Integer
            difYY = Now.Year - datanascimento.Year
            If System.DateTime.Now.Month < datanascimento.Month Or
                (System.DateTime.Now.Month = datanascimento.Month And
                System.DateTime.Now.Day < datanascimento.Day) Then
                difYY = difYY - 1
            End If

            Return difYY
        Else
            ' Any eIdadeEm value other than Dias, Meses or Anos gives 0.
            Return 0
        End If
    End Function

    ''' <summary>
    ''' In-memory attachment for SendMail: Nome becomes the attachment's file name and Conteudo is
    ''' wrapped in a MemoryStream. A Nothing Conteudo makes the MemoryStream constructor throw, and
    ''' that counts as a mail failure.
    ''' </summary>
    Public Class ArquivoAnexo
        Public Nome As String
        Public Conteudo() As Byte
    End Class

#Region "Métodos do DBUpdater"
    ''' <summary>
    ''' Sets the main, DW and GPS connections directly from the given object, skipping the registry
    ''' and the parameter loaders, and stores the passwords as given. It does not set
    ''' _bancosInicializados, so EventosExcluidos keeps returning empty lists.
    ''' </summary>
    Public Shared Sub InicializaBancosDBUpdater(oConection As ConnectionNoDBUpdater)
        Try
            DBControl.ConnectionString = oConection.ConnectionString
            DBControl.Password = oConection.Password
            DBControl.ConnectionStringDW = oConection.ConnectionStringDW
            DBControl.PasswordDW = oConection.PasswordDW
            DBControl.ConnectionStringGPS = oConection.ConnectionStringGPS
            DBControl.PasswordGPS = oConection.PasswordGPS

            ' Same connection check as InicializaBancos: a production connection is requested and
            ' released before returning.
            Dim cnProtocolo As SqlClient.SqlConnection = DBControl.GetDBConnection(eDatabases.Producao)
            DBControl.ReleaseDBConnection(cnProtocolo)
            cnProtocolo = Nothing

        Catch ex As Exception
            Throw New System.ApplicationException(String.Format("Problemas na carga dos parâmetros de banco de dados: {0}", ex.Message), ex)

        End Try
    End Sub

    ''' <summary>
    ''' Holder for the six values copied into DBControl by InicializaBancosDBUpdater. The
    ''' constructor takes them in pairs: production, DW, GPS.
    ''' </summary>
    Public Class ConnectionNoDBUpdater

        Public Sub New(StringConnectionProducao As String, sPasswordProducao As String, StringConnectionDW As String, sPasswordDW As String, StringConnectionGPS As String, sPasswordGPS As String)
            ConnectionString = StringConnectionProducao
            Password = sPasswordProducao
            ConnectionStringDW = StringConnectionDW
            PasswordDW = sPasswordDW
            ConnectionStringGPS = StringConnectionGPS
            PasswordGPS = sPasswordGPS
        End Sub
        Public ConnectionString As String
        Public Password As String

        Public ConnectionStringDW As String
        Public PasswordDW As String


        Public ConnectionStringGPS As String
        Public PasswordGPS As String

    End Class
#End Region

    ''' <summary>
    ''' Converte uma lista para datatable
    ''' </summary>
    ''' <param name="items">Lista</param>
    ''' <returns>datatable</returns>
    ''' <remarks></remarks>
    Public Shared Function ConverterListParaDataTable(Of T)(ByVal items As List(Of T)) As DataTable
        Try
            ' The table is named after T's short type name, without its namespace.
            Dim tb As New DataTable(GetType(T).Name)
            Dim props As PropertyInfo() = GetType(T).GetProperties(BindingFlags.Public Or BindingFlags.Instance)
            Dim prop As PropertyInfo

            For Each prop In props
                tb.Columns.Add(prop.Name)
            Next

            For Each item As T In items
                Dim values(props.Length - 1) As Object
                Dim i As Integer

                For i = 0 To props.Length - 1
                    ' GetValue with no index arguments; a property of T that needs an index throws
                    ' here.
                    values(i) = props(i).GetValue(item, Nothing)
                Next

                tb.Rows.Add(values)
            Next

            Return tb

        Catch ex As Exception
            Throw ex

        End Try
    End Function

    ''' <summary>
    ''' Removes trailing zeros after a ',' decimal separator, then a dangling comma: "12,500"
    ''' becomes "12,5" and "3,00" becomes "3". Text without a comma, such as "10", is returned
    ''' unchanged, so integer zeros are never trimmed. Where the current culture uses '.', the text
    ''' also comes back unchanged.
    ''' </summary>
    Public Shared Function VerificaZeroADireitaCampoDecimal(ByVal valor As Decimal) As String
        Dim sValor As String = String.Empty

        ' Decimal.ToString keeps the value's scale, which is why trailing zeros such as those in
        ' 12,500 can appear at all.
        If valor.ToString.Contains(",") Then
            sValor = valor.ToString.TrimEnd("0"c)
            If sValor.Substring(sValor.Length - 1).Equals(",") Then
                sValor = sValor.Remove(sValor.Length - 1)
            End If
        Else
            sValor = valor.ToString
        End If

        Return sValor
    End Function

    ''' <summary>
    ''' Runs sSql exactly as given against the chosen database and returns the first column of the
    ''' first row as text. A query that returns no rows gives Nothing.
    ''' </summary>
    Public Shared Function ExecutaSQLString(sSql As String, Optional oDatabase As eDatabases = eDatabases.Producao) As String
        Dim FinalConnection As SqlClient.SqlConnection = Nothing
        Dim exFinal As System.ApplicationException = Nothing
        Dim sRetorno As String = ""
        Try

            FinalConnection = DBControl.GetDBConnection(oDatabase)
            Try

                Using cmd As New SqlClient.SqlCommand
                    cmd.CommandText = sSql
                    ' Multiplies the command's default timeout by 100; with the usual default of
                    ' 30 seconds, that allows 3000 seconds.
                    cmd.CommandTimeout *= 100
                    cmd.Connection = FinalConnection
                    sRetorno = cmd.ExecuteScalar
                End Using

            Catch ex As Exception
                ' Command failures are held rather than thrown, so the connection below is
                ' released before the exception leaves the method.
                exFinal = New ApplicationException("Erro durante a execução do SQL. ", ex)
            End Try

            ' Reached on both success and command failure. If GetDBConnection itself fails, no
            ' connection was obtained and this step is skipped.
            DBControl.ReleaseDBConnection(FinalConnection)
            If exFinal IsNot Nothing Then
                Throw exFinal
            End If
            Return sRetorno
        Catch ex As Exception
            ' A plain Throw keeps the original stack, both for the wrapped command error and for
            ' connection failures.
            Throw
        End Try
    End Function

End Class
