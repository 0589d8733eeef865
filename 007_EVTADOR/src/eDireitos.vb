''' <summary>
''' Assigns a fixed integer code to each right named below and has no behavior of its own. Codes are
''' grouped by hundreds and tens. Most entity rights come as a Leitura and Escrita pair whose
''' Escrita value is the Leitura value plus one, as with CadastroPaisesLeitura at 200 and
''' CadastroPaisesEscrita at 201. Every member carries an explicit value and no two members share
''' one. A new member can therefore go anywhere in the list without shifting existing codes, as long
''' as it takes an unused number.
''' </summary>
Public Enum eDireitos
    ''' <summary>
    ''' Beyond its Leitura and Escrita pair, the user block has a third right,
    ''' CadastroUsuariosResetFull at 102, and 103 to 109 have no member.
    ''' </summary>
    CadastroUsuariosLeitura = 100
    CadastroUsuariosEscrita = 101
    CadastroUsuariosResetFull = 102
    ''' <summary>
    ''' From here to 497 each entity gets a block of ten, with Leitura on the multiple of ten, and
    ''' some tens, such as 130 and 430, have no members at all.
    ''' </summary>
    CadastroPerfisLeitura = 110
    CadastroPerfisEscrita = 111
    CadastroTiposSocorrosLeitura = 120
    CadastroTiposSocorrosEscrita = 121
    CadastroEspecialidadesLeitura = 140
    CadastroEspecialidadesEscrita = 141
    CadastroIncidentesLeitura = 150
    CadastroIncidentesEscrita = 151
    CadastroIncidentesLocaisLeitura = 160
    CadastroIncidentesLocaisEscrita = 161
    CadastroQuestionariosLeitura = 170
    CadastroQuestionariosEscrita = 171
    CadastroCondutasLeitura = 180
    CadastroCondutasEscrita = 181
    CadastroClassificacoesLeitura = 190
    CadastroClassificacoesEscrita = 191
    CadastroPaisesLeitura = 200
    CadastroPaisesEscrita = 201
    CadastroEstadosLeitura = 210
    CadastroEstadosEscrita = 211
    CadastroCidadesLeitura = 220
    CadastroCidadesEscrita = 221
    CadastroBairrosLeitura = 230
    CadastroBairrosEscrita = 231
    CadastroRegioesLeitura = 240
    CadastroRegioesEscrita = 241
    ''' <summary>
    ''' VerTodasRegioes takes 242, the next free unit in the region block after its pair, and has no
    ''' Escrita counterpart.
    ''' </summary>
    VerTodasRegioes = 242
    CadastroCentraisLeitura = 250
    CadastroCentraisEscrita = 251
    CadastroPessoasLeitura = 260
    CadastroPessoasEscrita = 261
    CadastroTurnosLeitura = 270
    CadastroTurnosEscrita = 271
    CadastroVeiculosLeitura = 280
    CadastroVeiculosEscrita = 281
    ''' <summary>
    ''' The Terceirizadas rights share the vehicle ten, taking 282 to 285 after the vehicle pair at
    ''' 280 and 281, so 286 to 289 are unused.
    ''' </summary>
    CadastroTerceirizadasLeitura = 282
    CadastroTerceirizadasEscrita = 283
    UtilizarTerceirizadas = 284
    TerceirizadasUtilizarMapa = 285
    CadastroTiposEquipesLeitura = 290
    CadastroTiposEquipesEscrita = 291
    CadastroCID10Leitura = 300
    CadastroCID10Escrita = 301
    CadastroBasesLeitura = 310
    CadastroBasesEscrita = 311
    CadastroReferenciasLeitura = 315
    CadastroReferenciasEscrita = 316
    CadastroEquipesLeitura = 320
    CadastroEquipesEscrita = 321
    ''' <summary>
    ''' MovimentacaoEquipes and ComporEquipesViaCtrlTrafego take 322 to 324 inside the team ten, and
    ''' the MovimentacaoEquipes pair ends in Edicao instead of Escrita.
    ''' </summary>
    MovimentacaoEquipesLeitura = 322
    MovimentacaoEquipesEdicao = 323
    ComporEquipesViaCtrlTrafego = 324
    ParametrosLeitura = 330
    ParametrosEscrita = 331
    CadastroEquipamentosEquipesLeitura = 340
    CadastroEquipamentosEquipesEscrita = 341
    CadastroHospitaisLeitura = 350
    CadastroHospitaisEscrita = 351
    ''' <summary>
    ''' CadastroHospitaisAlterarContadorUso at 352 is a third hospital right after the pair, like
    ''' 102 in the user block.
    ''' </summary>
    CadastroHospitaisAlterarContadorUso = 352
    CadastroInfoHospitaisLeitura = 360
    CadastroInfoHospitaisEscrita = 361
    CadastroEquipamentosHospitaisLeitura = 370
    CadastroEquipamentosHospitaisEscrita = 371
    CadastroAmbulanciasLeitura = 380
    CadastroAmbulanciasEscrita = 381
    CadastroSetupAeronavesLeitura = 390
    CadastroSetupAeronavesEscrita = 391
    CadastroAeronavesLeitura = 400
    CadastroAeronavesEscrita = 401
    CadastroTransportesAereosLeitura = 410
    CadastroTransportesAereosEscrita = 411
    CadastroServicosApoioLeitura = 420
    CadastroServicosApoioEscrita = 421
    CadastroFatosCausadoresLeitura = 440
    CadastroFatosCausadoresEscrita = 441
    CadastroTiposTransportesLeitura = 450
    CadastroTiposTransportesEscrita = 451
    CadastroMotivosTransportesLeitura = 460
    CadastroMotivosTransportesEscrita = 461
    CadastroTiposOutrosEventosLeitura = 470
    CadastroTiposOutrosEventosEscrita = 471
    CadastroAfastamentosTiposLeitura = 480
    CadastroAfastamentosTiposEscrita = 481
    ''' <summary>
    ''' The Afastamentos pair shares the 480 ten with the AfastamentosTipos pair, and the pairs
    ''' after it start at 486, 492, 494 and 496, closer than ten apart.
    ''' </summary>
    CadastroAfastamentosLeitura = 482
    CadastroAfastamentosEscrita = 483
    CadastroEscalasLeitura = 486
    CadastroEscalasEscrita = 487
    CadastroEscalasAbreviaturasLeitura = 492
    CadastroEscalasAbreviaturasEscrita = 493
    CadastroTurnosHorariosLeitura = 494
    CadastroTurnosHorariosEscrita = 495
    CadastroMotivosManterRegulacaoLeitura = 496
    CadastroMotivosManterRegulacaoEscrita = 497

    ''' <summary>
    ''' Query and module rights from 500 to 512 are single values numbered one after another, with
    ''' no Leitura and Escrita pairing.
    ''' </summary>
    ConsultaLigacoes = 500
    ConsultaChamados = 501
    ConsultaAcessos = 502
    ConsultaEventos = 503
    ConsultaCustomizada = 504
    ConsultaDecisoes = 505
    ConsultaExtrairDados = 506
    ConsultaGravacoes = 507
    ConsultaReports = 508
    UtilizarModuloGPS = 509
    UtilizarGPSEstatistica = 510
    ConsultaUtilizarHistorico = 511
    ConsultaReportsProducaoMR = 512

    CadastroSolicitantesLeitura = 600
    CadastroSolicitantesEscrita = 601
    ''' <summary>
    ''' CadastroSolicitantesSemRestricao at 602 is a third solicitante right after the pair.
    ''' </summary>
    CadastroSolicitantesSemRestricao = 602
    'Ocorrências e Chamados
    OcorrenciasColocarEmFA = 610
    ''' <summary>
    ''' Rights 610 to 612 are single values, and the classification pair that follows continues the
    ''' same ten at 613 and 614.
    ''' </summary>
    SolicitarSilencio = 611
    SolicitarPrioridade = 612
    'Classificações de Ocorrência
    CadastroClassificacoesOcorrenciasLeitura = 613
    CadastroClassificacoesOcorrenciasEscrita = 614
    'compativel com Windows (demais direitos abaixo de 1000)
    LiberarJanelasdaMDI = 650
    ''' <summary>
    ''' These three single rights take 650 to 652, leaving 615 to 649 and 653 to 699 unused.
    ''' </summary>
    InatividadeSemLogoff = 651
    MedicoIntervencionista = 652
    'novos direitos
    AberturaChamadoSocorro = 700
    ''' <summary>
    ''' Call-opening and call-operation rights from 700 to 717 run without gaps, and 718 to 720 are
    ''' unused before 721.
    ''' </summary>
    AberturaChamadoSocorroMultiplo = 701
    AberturaChamadoTransporte = 702
    AberturaChamadoEvento = 703
    'Direitos de operação chamado -
    RegularChamadoEqMovel = 704
    RegularChamadoEqLocal = 705
    VisualizarChamadosAndamento = 706
    EditarPacientesChamado = 707
    EditarLocaisChamado = 708
    IncluirSinaisVitais = 709
    VisualizarChamado = 710
    EncerrarChamado = 711
    EncerrarEvento = 712
    VisualizarAgendaChamados = 713
    ImpressaoChamado = 714
    SalvarAudioChamado = 715
    OuvirAudioChamado = 716
    AlterarEquipeOcorrencia = 717
    'Direito de regular equipe do chamado independente do evento
    RegularEquipeEventos = 721
    VisualizarURLEquipe = 722
    'Direito de trasnferir apoio para se regular equipe da regulacao por padrao
    TrasnferirApoioRegulacao = 723
    ''' <summary>
    ''' With 724 skipped, 725 to 731 run consecutively, and 732 to 745 are unused before
    ''' FiltrarChamadoAndamento at 746.
    ''' </summary>
    ChamadoAbrirSemLigacao = 725
    RamalPresencaManual = 726
    LigacoesSaida = 727
    ChamadoAbrirPorCopia = 728
    RecepcaoChamadoLigacaoPermiteCopia = 729
    'Consulta de ligacoes no APP192
    App192ConsultarLigacoes = 730
    App192LiberarEnvioMidia = 731
    'Direito para Abrir a tela de Chamados em Andamento com um filtro definido por EXE passado por parametro.
    FiltrarChamadoAndamento = 746


    'Direitos da CMA
    MergeResources = 890
    ''' <summary>
    ''' EditarResources, MergeResources and UtilizarTelefonia are single rights at 900, 890 and 904,
    ''' none of them paired.
    ''' </summary>
    EditarResources = 900

    'Direito de Telefonia
    UtilizarTelefonia = 904

    'Direito do Faturamento Unimed
    VisualizarBandeiras = 910
    ''' <summary>
    ''' From 910 the rights mostly use Visualizar and Editar prefixes, with Editar one above
    ''' Visualizar, as with 910 and 911.
    ''' </summary>
    EditarBandeiras = 911
    VisualizarTiposClientes = 920
    EditarTiposClientes = 921
    VisualizarClientes = 930
    EditarClientes = 931
    EditarNotificacoes = 933
    EditarTelefones = 941
    VisualizarEncaminhamentos = 942
    VisualizarAnexos = 943
    IncluirAnexos = 944
    RemoverAnexos = 945
    ConsultarIndicadores = 946
    ''' <summary>
    ''' The numbering jumps from 946 to 1010, so 947 to 1009 have no member.
    ''' </summary>
    VisualizarSingulares = 1010
    EditarSingulares = 1011
    VisualizarFechamentos = 1020
    EditarFechamentos = 1021
    VisualizarFaturas = 1030
    EditarFaturas = 1031
    CancelarFaturas = 1032
    ''' <summary>
    ''' The six Apropriacoes rights from 1040 to 1045 are separate actions on one entity rather than
    ''' a single pair.
    ''' </summary>
    ApropriacoesConsulta = 1040
    ApropriacoesEditar = 1041
    ApropriacoesAbrirFechado = 1042
    ApropriacoesAbrirExportado = 1043
    ApropriacoesFechar = 1044
    ApropriacoesExportar = 1045
    CadastroContasValoresLeitura = 1050
    CadastroContasValoresEscrita = 1051
    ''' <summary>
    ''' SelecaoRegioes at 1052 is a single right placed directly after the CadastroContasValores
    ''' pair.
    ''' </summary>
    SelecaoRegioes = 1052
    'Categorias de atenção
    CategoriasAtencaoConsulta = 1060
    CategoriasAtencaoEditar = 1061
    CadastroFaturamentoLeitura = 1070
    CadastroFaturamentoEscrita = 1071
    ''' <summary>
    ''' A third faturamento right at 1072 follows the pair, as 102 and 352 do in their blocks.
    ''' </summary>
    CadastroFaturamentoEscritaChEncerrado = 1072
    'Tipos de Orçamento
    CadastroTiposOrcamentoLeitura = 1080
    CadastroTiposOrcamentoEscrita = 1081
    'Formas de Pagamento
    CadastroFormasPagamentoLeitura = 1090
    CadastroFormasPagamentoEscrita = 1091
    'Liberações para gerar senha de leito independente de visualização
    GerarSenhaLeito = 1100
    'Novas restrições:
    VizualizaChamadoEncerradoPorTempoIndetermindado = 1101
    ''' <summary>
    ''' Single rights 1101 to 1104 and 1112 to 1114 surround the CadastroHospitaisPreferencia pair
    ''' at 1110 and 1111.
    ''' </summary>
    SAPHMovelConfiguracoes = 1102
    VisualizaObservacaoSensivel = 1103
    VisualizaObservacaoSistema = 1104
    CadastroHospitaisPreferenciaLeitura = 1110
    CadastroHospitaisPreferenciaEscrita = 1111
    TelefonesVisualizar = 1112
    ConsultaChamadosViaWebService = 1113
    OuvirAudioChamadoEmAtendimento = 1114

    'Direitos SAPH Gestão / SAPHHO
    SAPHGestaoAcessar = 1200
    ''' <summary>
    ''' This block uses 1200 to 1204 and then 1210 to 1216 under the two sub-comments, all single
    ''' rights, leaving 1205 to 1209 unused.
    ''' </summary>
    SAPHGestaoPerfisEscrita = 1201
    SAPHGestaoAutorizarDispositivos = 1202
    SAPHGestaoVincularCidadesRegioes = 1203
    SAPHGestaoVincularServicos = 1204
    'Novos Direitos por menu
    SAPHGestaoMenuBoletins = 1210
    SAPHGestaoMenuAtendimentos = 1211
    SAPHGestaoMenuAmbulancias = 1212
    SAPHGestaoMenuRegulacao = 1213
    SAPHGestaoMenuRelatorios = 1214
    'Novos Direitos por módulos
    SAPHGestaoVisualizarRegulacoes = 1215
    SAPHGestaoTodosServicosERegioes = 1216

    'Material Médico Hospitalar
    'cadastro basicos
    CadastroApresentacaoLeitura = 1500
    ''' <summary>
    ''' Material rights run in tens from 1500 to 1590, and each value comes from the member's
    ''' explicit number, so neither the list order nor the numbered sub-comments affect it.
    ''' </summary>
    CadastroApresentacaoEscrita = 1501
    CadastroFabricanteLeitura = 1510
    CadastroFabricanteEscrita = 1511
    CadastroUnidadeMetricaLeitura = 1520
    CadastroUnidadeMetricaEscrita = 1521
    '01) Cadastro de Tipos de Materiais Primários
    CadastroMateriaisTiposPrimariosLeitura = 1530
    CadastroMateriaisTiposPrimariosEscrita = 1531
    '02) Cadastros Tipos de Materiais Secundários
    CadastroMateriaisTiposLeitura = 1540
    CadastroMateriaisTiposEscrita = 1541
    '04) Cadastro de Tipos de Procedimentos
    CadastroProcedimentosTiposLeitura = 1550
    CadastroProcedimentosTiposEscrita = 1551
    '05) Cadastro de Protocolos de Procedimento
    CadastroProtocolosProcedimentosLeitura = 1560
    CadastroProtocolosProcedimentosEscrita = 1561
    '03) Cadastro de Estoques
    CadastroEstoquesLeitura = 1570
    CadastroEstoquesEscrita = 1571
    'Check List de Equipes
    CadastroEstoquesChecklistsCriar = 1572

    '06) Cadastro de Justificativas para Checagem
    CadastroJustificativasChecagensPrescricoesLeitura = 1580
    CadastroJustificativasChecagensPrescricoesEscrita = 1581

    ConsumoPorChamadoLeitura = 1590
    ConsumoPorChamadoEscrita = 1591

    'PCR
    PCRCadastroVoluntariosLeitura = 1600
    ''' <summary>
    ''' The three PCR rights take 1600 to 1602 as separate values.
    ''' </summary>
    PCRCadastroVoluntariosEscrita = 1601
    PCRAcionarVoluntarios = 1602

    'CHECKLIST
    ChecklistTermosLeitura = 1700
    ''' <summary>
    ''' Checklist pairs are packed into consecutive numbers from 1700 to 1711, so Leitura falls on
    ''' each even value instead of on each multiple of ten.
    ''' </summary>
    ChecklistTermosEscrita = 1701
    ChecklistPermissoesLeitura = 1702
    ChecklistPermissoesEscrita = 1703
    ChecklistPermissoesUsuariosLeitura = 1704
    ChecklistPermissoesUsuariosEscrita = 1705
    ChecklistQuestoesLeitura = 1706
    ChecklistQuestoesEscrita = 1707
    ChecklistGruposLeitura = 1708
    ChecklistGruposEscrita = 1709
    ChecklistTiposLeitura = 1710
    ChecklistTiposEscrita = 1711

    'Questionários e Avaliações
    CadastroQuestoesGrupoLeitura = 1800
    ''' <summary>
    ''' Question and evaluation pairs return to tens, with Leitura on each multiple of ten from 1800
    ''' to 1880 and Escrita one above.
    ''' </summary>
    CadastroQuestoesGrupoEscrita = 1801
    CadastroQuestoesGrupoTipoSocorroLeitura = 1810
    CadastroQuestoesGrupoTipoSocorroEscrita = 1811
    CadastroQuestoesGrupoCIDLeitura = 1820
    CadastroQuestoesGrupoCIDEscrita = 1821
    CadastroQuestoesLeitura = 1830
    CadastroQuestoesEscrita = 1831
    CadastroAvaliacoesLeitura = 1840
    CadastroAvaliacoesEscrita = 1841
    CadastroAvaliacoesItensLeitura = 1850
    CadastroAvaliacoesItensEscrita = 1851
    CadastroAvaliacoesNovasLeitura = 1860
    CadastroAvaliacoesNovasEscrita = 1861
    'termos cadastrados para o boletim
    CadastroTermosBoletimLeitura = 1870
    CadastroTermosBoletimEscrita = 1871

    CadastroTermosPacientesLeitura = 1880
    CadastroTermosPacientesEscrita = 1881

    'Lançamento do Boletim
    BoletimAPHEscrita = 1890
    ''' <summary>
    ''' The three boletim rights take 1890 to 1892 as single values.
    ''' </summary>
    BoletimAPHGerenciarImpressoes = 1891
    BoletimAPHVersaoImpressa = 1892

    'SAPH TELEFONES
    TelefoniaCapturarLigacaoFilaEntrada = 1900

    'SOSUnimed Questões
    SOSUnimedQuestoesLeitura = 2010
    ''' <summary>
    ''' Pairs here start at 2010 and 2020, while 2030 and 2031 are single rights.
    ''' </summary>
    SOSUnimedQuestoesEscrita = 2011
    'SOSUnimed Indique Um Amigo
    SOSUnimedIndiqueAmigoLeitura = 2020
    SOSUnimedIndiqueAmigoEscrita = 2021
    'SOSUnimed Consulta Satisfação
    SOSUnimedConsultaSatisfacao = 2030
    SOSUnimedConsultarLigacoes = 2031

    'SOS Unimed
    SOSUnimedGestaoAcessar = 2100
    ''' <summary>
    ''' 2100 and 2110 are single rights and the questionnaire pair uses 2120 and 2121, while the
    ''' last member, ExportacaoBPA, has the highest code, 3000.
    ''' </summary>
    UnimedChamadosGeracaoBoletos = 2110
    CadastroQuestionarioRecepcaoLeitura = 2120
    CadastroQuestionarioRecepcaoEscrita = 2121

    'BPA TOTAL
    ExportacaoBPA = 3000
End Enum
