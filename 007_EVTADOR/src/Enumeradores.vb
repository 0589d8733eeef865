Public Enum ResultadoTesteDeAlocacao
    ''' <summary>
    ''' PodeAlocar is 0, the default value, so an unassigned result reads as PodeAlocar.
    ''' </summary>
    PodeAlocar = 0
    PessoaAfastada = 1
    ElaJaEstáNessaEscala = 2
    EstamosCheios = 3
    ElaJaEstaAlocadaNesseHorarioEmOutraEscala = 4
    JaFoiTreinadoNesseLocal = 5
    NãoPodeFazerSupervisãoBase = 6
End Enum

Public Enum TipoDeHoraTrabalhada
    HorarioNormal = 0
    HorarioExtra = 1
End Enum

Public Enum eAbreviaturas
    Plantao = -1
    Base = -2
    Extra = -3
    Treinamento = -4
    NaoExistente = -5
End Enum

Public Enum eAlertaCercaStatus
    Aberto = 0
    Finalizado = 1
    Encerrado = 2
    Anomalia = 99
End Enum

''' <summary>
''' Values are explicit and not in declaration order: 25 and 26 sit before 13. [Enum].GetValues
''' returns them sorted by value, not as listed. No member is 0, so an unassigned field holds an
''' unnamed value.
''' </summary>
Public Enum eAlertasCerca
    EquipeDeslocando = 1
    EquipeNoLocal = 2
    EquipeRemovendo = 3
    EquipeNoDestino = 4
    EquipeRetornando = 5
    EquipeNaBase = 6
    EquipeEmLocalInesperado = 7
    EquipeParadaSemMotivo = 8
    EquipeDeslocandoSemMotivo = 9
    DemoraParaComunicar = 10
    DemoraParaCiencia = 11
    DemoraParaDeslocar = 12
    DemoraParaRemover = 25
    DemoraParaRetornar = 26
    DemoraParaChegada = 13
    DemoraNoDestino = 14
    DemoraParaDecisao = 15
    LocalNaoGeorreferenciado = 16
    EquipeSemVeiculo = 17
    VeiculoSemRastreador = 18
    EquipeSemDispositivo = 19
    EquipeSemInformacoesRecentes = 20
    VeiculoSemInformacoesRecentes = 21
    DispositivoEVeiculoDistantes = 22
    EquipeSemIntegrantes = 23
    EquipeSemMedico = 24
    DemoraParaChegadaOrigem = 27
    DemoraParaChegadaDestino = 28
    DemoraParaChegadaBase = 29
End Enum

Public Enum eBoletimAPHModoCliente
    Aba = 1
    Janela = 2
End Enum

Public Enum eBoletimSituacaoEnvio
    AguardandoEnvio = 1
    Enviado = 2
    Erro = 3
End Enum

Public Enum eClassificacaoLigacao
    Chamando = 1
    Atendida = 2
    Transferida = 3
    Informacoes = 4
    Engano = 5
    Trote = 6
    Repetida = 7
    ForaAbrangencia = 8
    Regulacao = 9
    ConfirmacaoEndereco = 10
    ConfirmacaoPaciente = 11
    ConfirmacaoLeito = 12
    ComunicacaoEquipe = 13
    NaoClassificada = 14
    Interrompida = 15
    Decisao = 16
    ConfirmacaoMedico = 17
    ConfirmacaoTransp = 18
    ConfirmacaoResponsavel = 19
    ComunicacaoHospital = 20
    Atrelada = 21
    ServicoApoio = 22
    Abandonada = 23
    NaoClassificadaPorInercia = 24
    RadioOperacao = 25
    Conferencia = 26
    Voluntario = 27
    Consulta = 28
    Triagem = 29
End Enum

Public Enum eCodigoAcionamento
    Codigo1 = 1
    Codigo2 = 2
    Codigo3 = 3
End Enum

Public Enum eComando
    cmdSelect = 0
    cmdWhere = 1
End Enum

Public Enum eDatabases
    ''' <summary>
    ''' Values 2 and 7 have no member; casting them yields an unnamed value that ToString prints as
    ''' a number.
    ''' </summary>
    Producao = 1
    DataWarehouse = 3
    AutotrackIntegra = 4
    GPS = 5
    TEL = 6
    MAT = 8
    CHK = 9
End Enum

Public Enum eDiaDaSemana
    ''' <summary>
    ''' Numbered like System.DayOfWeek, Sunday 0 to Saturday 6, so a cast between the two keeps the
    ''' day.
    ''' </summary>
    Domingo = 0
    Segunda = 1
    Terca = 2
    Quarta = 3
    Quinta = 4
    Sexta = 5
    Sabado = 6
End Enum

Public Enum eDiagnosticoTS
    DiagnosticoPrimeiraDecisaoTS = 0
    DiagnosticoSegundaDecisaoTS = 1
    DiagnosticoTransportesTS = 2
End Enum

''' <summary>
''' Every member has an explicit value, so reordering the lines as the comment below asks leaves the
''' numbers unchanged. Changing a number changes which member a stored or compared integer maps to.
''' No member has 0, the value an unassigned variable holds.
''' </summary>
Public Enum eTradutorTipo
    'coloque sempre em ordem alfabetica
    ServicoApoio = 1
    TipoSolicitante = 2
    TipoCliente = 3
    QuestaoGrupo = 4
    Questao = 5
    Especialidade = 6
    Hospital = 7
    Incidente = 8
    IncidenteLocal = 9
    MotivoManterRegulacao = 10
    MotivoTransporte = 11
    TipoSocorro = 12
    TipoTransporte = 13
    QuestionarioEstadoConsciencia = 14
    QuestionarioExposicao = 15
    QuestionarioVias = 16
    QuestionarioPulso = 17
    UF = 18
    Cidade = 19
    Bairro = 20
End Enum

Public Enum eTipoTerminal
    Publico = 1
    Privado = 2
    Movel = 3
End Enum

''' <summary>
''' Backed by Byte, so values stay within 0 to 255. Diario, Semanal and Mensal use the same numbers,
''' 1 to 3, as ePeriodicidade; Custom (4) has no counterpart there.
''' </summary>
Public Enum eTipoFiltroData As Byte
    Diario = 1
    Semanal = 2
    Mensal = 3
    Custom = 4
End Enum


''' <summary>
''' Atendido is 0 and so is the default; EmAtendimento is 1.
''' </summary>
Public Enum eTipoRegistro
    Atendido = 0
    EmAtendimento = 1
End Enum

''' <summary>
''' SemRetorno is 0, so an unassigned return state reads as SemRetorno.
''' </summary>
Public Enum elocalRetorno
    SemRetorno = 0
    Previsto = 1
    Solicitado = 2
    Realizado = 3
    Cancelado = 4
End Enum

''' <summary>
''' Each provider version is a separate member, so a new version needs a new number. Google is 0,
''' which is also what an unassigned variable holds.
''' </summary>
Public Enum eProvedorGeoReferenciamento
    Google = 0
    GeoCodeFarmV2 = 1
    GeoCodeFarmV3 = 2
    GeoCodeFarmV4 = 3
    Here = 4
    HereV7 = 5
    GeoAPI = 6
End Enum

Public Enum eTipoLocais
    Normal = 0
    Regioes = 1
    Cidades = 2
    Bairros = 3
End Enum

Public Enum eTipoObservacao
    Normal = 0
    Restrita = 1
    Sistema = 2
End Enum


Public Enum ePeriodicidade
    Diaria = 1
    Semanal = 2
    Mensal = 3
End Enum

''' <summary>
''' No member has the value 2, so [Enum].IsDefined returns False for 2, and ToString gives "2"
''' instead of a name. Média is 3 and Severa is 4.
''' </summary>
Public Enum ePeso_Gravidade
    Normal = 0
    Pequena = 1
    Média = 3
    Severa = 4
End Enum

Public Enum eRelacaoChamados
    NaoInformado = 0
    Pais = 1
    Irmaos = 2
    Primos = 3
    Tios = 4
    Conhecidos = 5
    Conjuge = 6
    Filho = 7
    Avos = 8
    Cunhado = 9
    Proprio = 10
End Enum

Public Enum eSaphMovelSistema
    Antigo = 0
    Novo = 1
End Enum


''' <summary>
''' Backed by Byte, so every value must stay within 0 to 255. There is no member for 0, which is
''' what an unassigned variable of this type holds.
''' </summary>
Public Enum eSituacaoChamado As Byte
    Aguardando = 1
    Regulacao = 2
    Missao = 3
    Informacoes = 4
    Encerrado = 5
    Interrompido = 6
    NoLocal = 7
    FaltandoSegunda = 8
    ApoioRegulacao = 9
    Transferido = 10
    Desativado = 11
    AltaHospitalar = 12
    AvaliacaoSOS = 13
End Enum

''' <summary>
''' Backed by Byte, with no member for 0. An unassigned variable holds 0, which matches none of
''' Aberto, Atendimento or Finalizado.
''' </summary>
Public Enum eSituacaoPaciente As Byte
    Aberto = 1
    Atendimento = 2
    Finalizado = 3
    EncerradoSemRegulacao = 4
    Liberado = 5
    Obito = 6
    Cancelado = 7
End Enum


Public Enum eSituacaoApropriacao
    Aberto = 1
    Fechado = 2
    Exportado = 3
End Enum

''' <summary>
''' Backed by Byte, with no member for 0. A field left unset holds 0, and ToString renders it as
''' "0".
''' </summary>
Public Enum eSituacaoFatura As Byte

    Gerada = 1
    Impressa = 2
    Cancelada = 3

End Enum

''' <summary>
''' No member has the value 1. The integer 1 still converts to this type without error, but it
''' matches no named member.
''' </summary>
Public Enum eSAPHRecursos
    UsaSAPHDB = 0
    UsaBeneficiarioORACLE = 2
    UsaSensedia = 3
End Enum

Public Enum eTiposEnderecos
    Residencial = 1
    Comercial = 2
    CasaDeCampo = 3
    CasaDePraia = 4
    CaixaPostal = 5
    Contato = 6
    Matriz = 7
    Filial = 8
    Outros = 9
    Cobranca = 10
    Principal = 11
End Enum

''' <summary>
''' The underlying type is Integer, so Equipe (-2) and Hospital (-1) are valid values. Any storage
''' or conversion of this type must accept negative numbers.
''' </summary>
Public Enum eTiposTelefones
    Equipe = -2
    Hospital = -1
    Residencial = 1
    Comercial = 2
    Movel = 3
    Contato = 4
    Recados = 5
    Publico = 6
    Principal = 7
End Enum

''' <summary>
''' Uses the same numbers as eSituacaoHospitais: 0 for NaoAvaliado, 1 for Operacional and 2 for
''' ForaDeAcao. An unassigned variable holds 0 and reads as NaoAvaliado.
''' </summary>
Public Enum eSituacaoEquipamento
    'coloque sempre em ordem alfabética
    NaoAvaliado = 0
    Operacional = 1
    ForaDeAcao = 2
End Enum

Public Enum eSituacaoEspecialidades
    Operacional = 1
    NaoConfirmado = 2
    Indisponivel = 3
End Enum
''' <summary>
''' Values run 3, 2, 1 in declaration order. [Enum].GetValues returns them sorted by value, so
''' APHMovel comes first.
''' </summary>
Public Enum eTiposInsumos
    'ALTERAR TEXTO NO ARQUIVO VG_Monitoramento.SP_MAT_Exporta_Itens
    Procedimentos = 3
    Materiais = 2
    APHMovel = 1
    'permitir edição, pois quando reload ele deleta os insumos se n for implementado
End Enum


Public Enum eTipoMaterial As Byte
    Medicamento = 1
    Equipamento = 2
    Insumo = 3
End Enum

Public Enum eTipoConsumo As Byte
    Duravel = 1
    Consumo = 2
    Descartavel = 3
    Recarregavel = 4
End Enum

''' <summary>
''' Outros is 0, so an unassigned variable of this type reads as Outros.
''' </summary>
Public Enum eTipoEstoque As Byte
    Outros = 0
    Base = 1
    Equipe = 2
End Enum

''' <summary>
''' SemChecklist is 0, so it is also the value of an unassigned variable.
''' </summary>
Public Enum eTipoChecklist As Byte
    SemChecklist = 0
    ConferenciaSimples = 1
    InformarValor = 2
End Enum

''' <summary>
''' Operacional and ForaDeAcao have the same numbers as in eSituacaoHospitais and
''' eSituacaoEquipamento. Inativa (3) exists only here, and this type has no member for 0.
''' </summary>
Public Enum eSituacaoEquipe
    Operacional = 1
    ForaDeAcao = 2
    Inativa = 3
    Regulador = 4
End Enum

Public Enum eTipoCliente
    Geral = 0
    Associado = 1
    Particular = 2
    AreaProtegida = 3
    NaoIdentificado = 4
    Paciente = 5
End Enum

''' <summary>
''' MedicoRegulador is 0, the value of an unassigned variable of this type.
''' </summary>
Public Enum eTipoTransferencia
    MedicoRegulador = 0
    ROP = 1
    Apoio = 2
End Enum

''' <summary>
''' 0 is also what an unassigned variable holds, so a hospital whose state is never set reads as
''' NaoAvaliado. Each value is explicit, so the number on each member is what must stay fixed;
''' moving the lines alone changes no value.
''' </summary>
Public Enum eSituacaoHospitais
    'nao altere jamais esta ordem!
    NaoAvaliado = 0
    Operacional = 1
    ForaDeAcao = 2
End Enum

''' <summary>
''' Previsao is 3, the number eTipoDecisaoSaphReports gives Transporte: the transport forecast
''' decisions are the ones the reports count as transport.
''' </summary>
Public Enum eTipoDecisao
    Nenhuma = 0
    Primeira = 1
    Segunda = 2
    Previsao = 3
    BO_Aprovado = 4
End Enum

''' <summary>
''' Nenhuma, Primeira and Segunda carry the same numbers as in eTipoDecisao, so a value from that
''' enum converts here unchanged. Transporte (3) is eTipoDecisao.Previsao.
''' </summary>
Public Enum eTipoDecisaoSaphReports
    Nenhuma = 0
    Primeira = 1
    Segunda = 2
    Transporte = 3
End Enum

Public Enum eTipoDireito
    Geral = 0
    Gestao = 1
End Enum

''' <summary>
''' Unitario is declared first but has the highest value, 5. [Enum].GetValues and any sort by value
''' put it last, and 0 is not a member.
''' </summary>
Public Enum eTipoUnidadeMetrica
    Unitario = 5
    Volume = 1
    Peso = 2
    Concentracao = 3
    Vazao = 4
End Enum

''' <summary>
''' NaoDefinido is -1, but an unassigned variable of this type holds 0, which is
''' ConsultaTodasEquipes. A field that is never set therefore reads as "all teams", not as
''' undefined.
''' </summary>
Public Enum eTipoDadosConsultaSaphReportsExibicaoTipoEquipe

    NaoDefinido = -1
    ConsultaTodasEquipes = 0
    ConsultaNomeTipoEquipe = 1
    ConsultaNomeEquipe = 2

End Enum

Public Enum eTipoDadosConsultaSaphReports

    Dados = 0
    DadosOrigem = 1
    SubTabBaseLogsDistinct = 2

End Enum

''' <summary>
''' Report codes that Relatorio.Tipo holds for the time and call reports of DBReports.3; they
''' sit in a block of their own, apart from the eReports codes.
''' </summary>
Public Enum eTipoRelatorio
    RelatorioChamados = 700
    RelatorioClientesAtendidos = 701
    RelatorioTempoRecepcao = 702
    RelatorioTempoRecepcaoAtendimento = 703
    RelatorioTempoMedioAtendimento = 704
    RelatorioTempoEsperaChamada = 705
    RelatorioTempoEsperaLocalFTT = 706
    RelatorioTemposPadraoAmbulanciasSOS_Equipe = 707
    RelatorioTemposPadraoAmbulanciasSOS_FTT = 708
    RelatorioTemposPadraoAmbulanciasNaoSOS_Equipe = 709
    RelatorioTemposPadraoAmbulanciasNaoSOS_FTT = 710
    RelatorioTemposDistanciaEntreEquipesAmbulanciasSOS = 711
    RelatorioTemposDistanciaEntreEquipesAmbulanciasNSOS = 712
End Enum

''' <summary>
''' The time-band reports of PreparaFaixasTempos, by their eReports code: 510 to 512 are the
''' activation, departure and arrival reports, 513 the arrival-by-band report and 514 the total
''' mission time.
''' </summary>
Public Enum eTipoRelatorioEstatistica
    PorTempoAcionamento = 510
    PorTempoPartida = 511
    PorTempoChegada = 512
    PorTempoResposta = 513
    PorTempoExecucao = 514
End Enum

Public Enum eSimNao
    NAO = 0
    SIM = 1
End Enum

''' <summary>
''' Ordem of a patient within its call; the requester is the first.
''' </summary>
Public Enum eTipoOrdem
    Solicitante = 0
End Enum

Public Enum eSentido
    Entrada = 1
    Saida = 2
    Transferencia = 3
End Enum

Public Enum eServicoFluxo
    NaoPermitido = 0
    Permitido = 1
    FluxoAutomatico = 2
    RegulacaoAutomatica = 3
End Enum

''' <summary>
''' The hundreds digit groups the reports: 101 to 108 for calls, 210 to 226 for rescue, 410 to 418
''' for transport and 510 to 516 for missions, plus 600 to 602 and 901.
''' REGULACOES_OBSERVACOES_CLASSIFICADAS (221) sits in the 200 block. Values are not contiguous, so
''' stepping from the lowest number to the highest hits undefined values.
''' </summary>
Public Enum eReports
    LIGACOES_Recebidas_Por_Classificacao = 101
    LIGACOES_Recebidas_Por_Hora_Ramal = 102
    LIGACOES_Recebidas_Por_Hora_Perfil_Tarm = 103
    LIGACOES_Tempo_Medio_Tarm = 104
    LIGACOES_Tempo_Medio_MR = 105
    LIGACOES_Tempo_Espera_Fila_Regulacao = 106
    LIGACOES_Recebidas_Por_Hora_Perfil_MR = 107
    LIGACOES_Recebidas_Tempo_Medio_Hora_Tarm = 108
    '--
    SOCORRO_TIPO_DECISAO = 210
    SOCORRO_INCIDENTE_LOCAL = 211
    SOCORRO_MISSOES_DEMANDADAS = 212
    SOCORRO_MISSOES_EM_APOIO = 213
    SOCORRO_CAUSA_TS = 214
    SOCORRO_CAUSA_TS_E_AFECCAO = 215
    SOCORRO_CAUSA_TS_E_AFECCAO_SEXO = 216
    SOCORRO_CAUSA_IDADE = 217
    SOCORRO_GRAVIDADE = 218
    SOCORRO_DECISAO_DESTINO_PACIENTES = 219
    SOCORRO_DESTINO_PACIENTES = 220
    REGULACOES_OBSERVACOES_CLASSIFICADAS = 221
    SOCORRO_ORIGEM_PACIENTES = 222
    SOCORRO_POR_TIPO_CLIENTE = 223
    SOCORRO_TODAS_REGULACOES = 224
    SOCORRO_MISSOES_DEMANDADAS_E_APOIO = 225
    SOCORRO_TIPO_DECISAO_HORA = 226
    '--
    TRANSPORTE_TIPO_DECISAO = 410
    TRANSPORTE_INCIDENTE_LOCAL = 411
    TRANSPORTE_TIPO_TRANSPORTE = 412
    TRANSPORTE_MOTIVO_TRANSPORTE = 413
    TRANSPORTE_CAUSA_TS = 414
    TRANSPORTE_CAUSA_TS_E_AFECCAO = 415
    TRANSPORTE_MISSOES_DEMANDADAS = 416
    TRANSPORTE_MISSOES_PORDESTINO = 417
    TRANSPORTE_POR_TIPO_CLIENTE = 418
    '--
    MISSOES_TEMPO_MEDIO_ACIONAMENTO = 510
    MISSOES_TEMPO_MEDIO_PARTIDA = 511
    MISSOES_TEMPO_MEDIO_CHEGADA_LOCAL = 512
    MISSOES_TEMPO_MEDIO_NO_DESTINO = 513
    MISSOES_TEMPO_MEDIO_TOTAL_MISSAO_SOCORRO = 514
    MISSOES_TEMPO_MEDIO_TOTAL_MISSAO_TRANSPORTE = 515
    MISSOES_TEMPO_MEDIO_RESPOSTA = 516
    '--
    RELATORIO_SCNES = 600
    PRODUCAO_MR = 601
    CHAMADOS_SAPH_US = 602
    MAPA_EPIDEMIOLOGICO = 901
End Enum

Public Enum eTipoChave
    CodCliente = 1
    CPF = 2
End Enum

''' <summary>
''' Fechado has no explicit value, so it takes Aberto plus one and is 1. A member inserted between
''' the two would shift it.
''' </summary>
Public Enum eStatusAlertaTerceirizada
    Aberto = 0
    Fechado
End Enum

''' <summary>
''' TempoDeslocar is fixed at 1, and each member after it takes the previous value plus one. So
''' TempoChegadaOrigem is 2, TempoParadoOrigem 3, TempoChegadaDestino 4 and TempoParadoDestino 5.
''' Inserting a member anywhere but at the end renumbers every member after it.
''' </summary>
Public Enum eTipoAlertaTerceirizada
    TempoDeslocar = 1
    TempoChegadaOrigem
    TempoParadoOrigem
    TempoChegadaDestino
    TempoParadoDestino
End Enum

''' <summary>
''' Each number identifies a parameter and never depends on position. Members carry explicit values
''' with gaps, for example 8, 24, 28 and 29 have no member. A new parameter goes into the block
''' whose header range covers it. A number already in use must not be given to a second member,
''' because Visual Basic accepts two members with the same value without error. An XML summary above
''' a group attaches only to the first member after it.
''' </summary>
Public Enum eParametros

    ''' <summary>
    ''' PAIS PADRAO DA CENTRAL
    ''' </summary>
    ''' <remarks></remarks>
    PaisPadrao = 1

    ''' <summary>
    ''' SERVIDOR DA TELEFONIA
    ''' </summary>
    ''' <remarks></remarks>
    ServidorTelefonia = 2

    ''' <summary>
    ''' PORTA DO SERVIDOR DA TELEFONIA
    ''' </summary>
    ''' <remarks></remarks>
    PortaTelefonia = 3

    ''' <summary>
    ''' PORTA DO SERVICE PROVIDER
    ''' </summary>
    ''' <remarks></remarks>
    ServiceProvider = 4

    ''' <summary>
    ''' CÓDIGO DO DIAGNÓSTICO (CID) DA PRIMEIRA DECISAO EXTERNA
    ''' </summary>
    ''' <remarks>USOU CID O FIXO PELA PRIMEIRA VEZ EM UM PARAMETRO</remarks>
    DiagPrimeiraDecisao = 5

    ''' <summary>
    ''' CÓDIGO DO DIAGNÓSTICO (CID) DEMAIS SOCORROS
    ''' </summary>
    ''' <remarks>USOU CID O FIXO PELA PRIMEIRA VEZ EM UM PARAMETRO</remarks>
    DiagDemaisSocorros = 6

    ''' <summary>
    ''' CÓDIGO DO DIAGNÓSTICO (CID) TRANSPORTES
    ''' </summary>
    ''' <remarks>USOU CID O FIXO PELA PRIMEIRA VEZ EM UM PARAMETRO</remarks>
    DiagTransportes = 7

    ''' <summary>
    ''' UTILIZAR CLIENTE IDENTIFICADO
    ''' </summary>
    ''' <remarks></remarks>
    UtilizarClienteIdentificado = 9

    ''' <summary>
    ''' RAMAL PADRAO DOS ATENDENTES
    ''' </summary>
    ''' <remarks></remarks>
    RamalEnfileiramento = 10

    ''' <summary>
    ''' ABRIR CHAMADOS INTERNOS
    ''' </summary>
    ''' <remarks></remarks>
    AbrirChamadosInternos = 11

    ''' <summary>
    ''' LIMITE PARA DECISAO SEM RECURSOS
    ''' </summary>
    ''' <remarks></remarks>
    LimiteDecisaoSemRecursos = 12

    ''' <summary>
    ''' HORAS PARA FECHAMENTO MANUAL
    ''' </summary>
    ''' <remarks></remarks>
    HorasParaFechamentoManual = 13

    ''' <summary>
    ''' UTILIZAR TRANSPORTE AEREO
    ''' </summary>
    ''' <remarks></remarks>
    UtilizarTransporteAereo = 14

    ''' <summary>
    ''' UTILZIAR AVISO SONORO
    ''' </summary>
    ''' <remarks></remarks>
    AvisoSonoroChamados = 15

    ''' <summary>
    ''' UTILZIAR AVISO SONORO
    ''' </summary>
    ''' <remarks></remarks>
    AvisoSonoroEquipes = 16

    ''' <summary>
    ''' AVISO SONORO AGENDA
    ''' </summary>
    ''' <remarks></remarks>
    AvisoSonoroAgenda = 17

    ''' <summary>
    ''' CÓDIGO DE LINHA PARA OPERADORAS EXTERNAS
    ''' </summary>
    ''' <remarks></remarks>
    CodigoLinhaExterna = 18

    ''' <summary>
    ''' UTILIZAR EVENTOS
    ''' </summary>
    ''' <remarks></remarks>
    UtilizarEventos = 19

    ''' <summary>
    ''' CÓDIGO DE ÁREA LOCAL
    ''' </summary>
    ''' <remarks></remarks>
    CodigoAreaLocal = 20

    ''' <summary>
    ''' OPERADORA PARA CHAMADAS LONGA DISTANCIA
    ''' </summary>
    ''' <remarks></remarks>
    OperadoraLongaDistancia = 21

    ''' <summary>
    ''' TEMPO LIMITE TRANSFERENCIA
    ''' </summary>
    ''' <remarks></remarks>
    TempoLimiteTransferencia = 22

    ''' <summary>
    ''' URL DA APLICACAO WEB
    ''' </summary>
    ''' <remarks></remarks>
    URLAplicacaoWEB = 23

    ''' <summary>
    ''' MOTIVOS PARA ANDAMENTO
    ''' </summary>
    ''' <remarks></remarks>
    MotivosAndamento = 25

    ''' <summary>
    ''' EXIBIR PESQUISA POR ENDERECO
    ''' </summary>
    ''' <remarks></remarks>
    ExibirPesquisaEndereco = 26

    ''' <summary>
    ''' PATH DOS DEFS WEB DO SAPHWEB
    ''' </summary>
    ''' <remarks></remarks>
    CaminhoDEFs = 27

    SAPHMovelUsuarioNotificacao = 30
    ChamadosRefreshRate = 34
    BoosterMedico = 35
    EquipesRefreshRate = 36
    ChamadosRefreshRateMedico = 37
    ValidarRegiaoNaoSocorro = 38
    MinimoCodCliente = 40
    TipoClienteDefault = 41
    MotivosSalvarInformacoes = 42
    MaxRegClientes = 43
    AtivarPausaAtualizacao = 44
    ChaveAtivacao = 45
    MenuLivre = 46
    ExibirDiscagemROP = 47

    LimiteF7Transporte = 49

    ''' <summary>
    ''' BAIRRO DEFAULT PARA RETORNOS INTERROMPIDOS
    ''' </summary>
    ''' <remarks></remarks>
    BairroDefaultInterrompida = 50

    ''' <summary>
    ''' COMPOSICAO DE TREINAMENTO
    ''' </summary>
    ''' <remarks></remarks>
    UtilizarApoioRegulacao = 51

    ''' <summary>
    ''' PARAMETRO UTILIZADO PARA IDENTIFICAR SE O HOJE É UNIMED NA TELEFONIA ANTIGA (OCEANO), 1 PARA SIM, 0 PARA NAO
    ''' </summary>
    UtilizarFaturamento = 52

    ''' <summary>
    ''' Versão atual do sistema
    ''' </summary>
    VersaoAtual = 56

    ModuloViewerAtivado = 57
    TempoLimiteModuloViewer = 58
    IndicadoresRefreshRate = 59
    IndicadoresIntervaloTempoResposta = 60

    GravacoesE1CaminhoPesquisa = 61
    ModuloGPSAtivado = 62

    TRUEMessage = 65

    QuestionarioObrigatorioPrimDecisao = 67

    RecepcaoComRegulacaoInformacoes = 72

    CredenciaisAcessoGravacoesE1 = 73

    TransporteSemDestino = 75

    UtilizaE1ParaGravar = 76

    E1ChaveCriptografia = 77

    ModuloEscalasAtivado = 78

    UtilizaPesquisaFoneticaPaciente = 79

    ClienteCadastroAtivoParaTransporte = 80

    ''' <summary>
    ''' TEMPO QUE UM CHAMADO FICA DISPONÍVEL PARA VISUALIZAÇÃO PÓS FINALIZAÇÃO DO MESMO
    ''' </summary>
    ChamadoTempoMaximoVisualizacaoMinutos = 101

    ''' <summary>
    ''' TEMPO PARA AVISO DE CHAMADOS COM INERCIA NO ABERTO
    ''' </summary>
    ChamadoTempoAvisoInerciaAberturaSegundos = 102

    ''' <summary>
    ''' CHAMADO POSSUI PAUSA PRODUTIVA E EXIBE MOTIVOS PARA O CHAMADO PARANDO AO ABRIR OUTRO CHAMADO
    ''' </summary>
    CentralPausaProdutivaHabilitada = 103

    ''' <summary>
    ''' TENTATIVAS PARA LOGAR NO DEVICE MOVEL
    ''' </summary>
    SAPHMovelTentativasConexao = 106
    ''' <summary>
    ''' TELEFONES DA CENTRAL NO SAPHMOVEL PARA CONTATO DIRETO
    ''' </summary>
    SAPHMovelTelefonesCentral = 107

    ''' <summary>
    ''' TEMPO PARA AVISO DE FECHAMENTO AUTOMATICO DE CHAMADOS COM INERCIA NO ABERTO
    ''' </summary>
    ChamadoTempoFechamentoAutomaticoInerciaAberturaSegundos = 108

    ''' <summary>
    ''' TEMPO LIMITE PARA O MOTIVO "FORA DO GANCHO" DURANTE TRANSFERENCIAS
    ''' </summary>
    TelefoniaTempoForaDoGancho = 109

    ''' <summary>
    ''' TEMPO QUE O CHAMADO FICA CONECTADO AO ULTIMO ATENDENTE
    ''' </summary>
    BaseHistoricaTempoTransferencia = 110

    ''' <summary>
    ''' INTERVALO DE DESCARTE DOS DADOS DO CACHE DA GELADEIRA NO PAINEL DA CERCA
    ''' </summary>
    PainelCercaCacheIntervaloDescarteGPS = 111

    ''' <summary>
    ''' INTERVALO DE LIMPEZA DOS DADOS DO CACHE DA GELADEIRA NO PAINEL DA CERCA
    ''' </summary>
    PainelCercaCacheIntervaloLimpeza = 112

    LogEventosIgnorados = 113

    DecisaoCopiaDadosRegulacaoTipo1paraTipo2 = 114

    DecisaoNaoCopiaProtocoloCondutaTipo1paraTipo2 = 115

    LocaisListaEventosNaoPermiteAlteracaoDestino = 116

    ''' <summary>
    ''' Acesso SAPHMovel Novo.
    ''' </summary>
    SAPHMovelPortaNovo = 117

    DecisaoSelecaoComMapa = 120

    ChamadosAvisoDescarteClassificacaoLigacao = 121

    FluxoRegistroSemCienteEquipe = 122

    EventosEquipeDaVez = 123

    DecisaoEquipesDaRegiao = 124

    LogoffPorInatividade = 125

    ChamadosEncaminharParaEnfermagem = 126

    ClienteCadastroUsaAtivoParFitro = 127

    EquipeConsistirTipoVeiculo = 128

    EquipeConsistirCidadeVeiculo = 129

    ChamadosProntuariosFiltraClienteOuCPF_CNPJ = 130

    RefreshRateHospitaisEspecialidades = 131

    DecisaoDestinoRemocao = 132

    DecisaoDestinoEquipe = 133

    RecepcaoAcessoDW = 134

    GDI_IntervaloEventLog = 140
    GDI_AlertaLimiteGDI = 141

    ''' <summary>
    ''' URL do webservice Principal de guias da Unimed Sensedia.
    ''' </summary>
    SoaUnimedGuiasURL = 200

    ''' <summary>
    ''' Timeout, em segundos, da chamada do webservice Principal de guias da Unimed Sensedia.
    ''' </summary>
    SoaUnimedGuiasTimeout = 203

    CategoriasAtencaoUtilizar = 205

    ''' <summary>
    ''' Campo SOLICITANTE obrigatório para registro de chamados.
    ''' </summary>
    ChamadoSolicitanteObrigatOrio = 210

    ClienteComAtividadePorBandeira = 211


    ''' <summary>
    ''' Dados para conexão com as APIs Sensedia.
    ''' </summary>
    UnimedSensediaAPIURI = 212
    UnimedSensediaAPICliente = 213
    UnimedSensediaAPISenhaCliente = 214


    ''' <summary>
    ''' Dados para identificação do prestador a ser incluso nas chamadas ao webservice Principal de
    ''' guias da Unimed Sensedia
    ''' </summary>
    ''' <remarks></remarks>
    SOAGuiasPrestadorCodigoPrestadorNaOperadora = 220
    SOAGuiasRegistroANS = 221
    SOAGuiasContratadoSolicitanteCodigoPrestNaOper = 222
    SOAGuiasContratadoSolicitanteNomeContratado = 223
    SOAGuiasProfissionalSolicitanteCrm = 224
    SOAGuiasProfissionalSolicitanteCbo = 225
    SOAGuiasContratadoExecutanteCodigoPrestNaOper = 226
    SOAGuiasContratadoExecutanteNomeContratado = 227


    ''''''''''''''''''''''''''''''''''''''''''''''''''
    ' GRUPO: SFCliente
    ' DESCRICAO: STORE PROCEDURES DA BASE DE DADOS SFCliente CRIADAS PARA ATENDER ESPECIFICIDADES DE ALGUNS CLIENTES
    ' INICIO: 300
    ' FIM: 399
    ' NOTAS: OVERRIDE DE SPs, QUE POR PADRAO É ATIVADO
    ''''''''''''''''''''''''''''''''''''''''''''''''''
    SFClientePesquisaExterna = 300
    SFClientesConsultaCodClientePorFiltroTelefone = 301
    SFClientesConsultaClientesSelectGenerico = 302
    SFClientesCarregaPorFiltroTelefone = 303
    SFClientesCarregaLista = 304
    SFEnderecosCarregaLista = 305
    SFTelefonesCarregaLista = 306

    ''''''''''''''''''''''''''''''''''''''''''''''''''
    ' GRUPO: VAGA ZERO
    ' DESCRICAO: ALERTAS DE VAGA ZERO
    ' INICIO: 400
    ' FIM: 499
    ' NOTAS:
    ''''''''''''''''''''''''''''''''''''''''''''''''''
    ''' <summary>
    ''' Parametros de Vaga Zero
    ''' </summary>
    ''' <remarks></remarks>
    UtilizarVagaZero = 400
    AlertaVagaZeroSocorro = 401
    VagaZeroHospitaisSocorro = 402
    AlertaVagaZeroTransporte = 403
    VagaZeroHospitaisTransporte = 404

    ''''''''''''''''''''''''''''''''''''''''''''''''''
    ' GRUPO: FLUXO
    ' DESCRICAO: PARAMETROS DE FLUXO DE INFORMACOES
    ' INICIO: 500
    ' FIM: 599
    ' NOTAS:
    ''''''''''''''''''''''''''''''''''''''''''''''''''
    ''' <summary>
    ''' Tamanho máximo do arquivo que pode ser importado como Anexo no SAPH US (em Megabytes)
    ''' </summary>
    ''' <remarks></remarks>
    SAPHUSAnexoTamanhoMaximo = 500

    ' ================= INICIO GRUPO: ESCALAS =================
    ' VALOR DO PARAMETRO SISTEMA ESTA COM BIT
    ' INICIO : 1000
    ' FIM : 1099
    ' NOTAS: 
    ' =========================================================
    ''' <summary>
    ''' Parâmetro para definir como as Linhas e Locais serão ordenados na Escalas.
    ''' </summary>
    ''' <value>Um código ("Area/Entidade/Regiao" ou "Entidade/Area/Regiao") que defina 
    ''' como os Locais devem ser ordenados.</value>
    ''' <remarks></remarks>
    EscalasOrdemDosLocais = 1000
    ''' <summary>
    ''' Parâmetro para definir a ordem de execução de geração de eventos de "PRÉ-ALOCADO" nas escalas.
    ''' </summary>
    ''' <value>Um código ("LNTS" ou "NTSL") que defina a ordem de execução de geração de eventos de "PRÉ-ALOCADO".</value>
    ''' <remarks></remarks>
    EscalasOrdemDeExecucao = 1001

    ''' <summary>
    ''' Parâmetro para habilitar o log de Comandos Telefônicos no sistema.
    ''' </summary>
    ''' <remarks></remarks>
    LogCSTA = 1002

    ''' <summary>
    ''' Parâmetro para definir se o sistema permitirá ou não a seleção de uma região ao se deslocar uma equipe de transporte.
    ''' </summary>
    ''' <remarks></remarks>
    SelecaoRegiaoEquipeTransporte = 1003

    ''' <summary>
    ''' Define o tempo limite (em minutos) para reconectar um ramal de entrada.
    ''' </summary>
    ''' <remarks></remarks>
    TempoReconectarRamaisEntrada = 1005

    ''' <summary>
    ''' Define o tempo limite (em minutos) de necessidade do PAF sem meios disponíveis para um determinado chamado.
    ''' </summary>
    ''' <remarks></remarks>
    TempoNecessariaSemMeios = 1006

    ''' <summary>
    ''' Define o tempo para manter um chamado em regulação. 
    ''' </summary>
    ''' <remarks></remarks>
    TempoManterEmRegulacao = 1007

    DecisaoSemMeiosAdvertEquipesDisponiveis = 1008
    DecisaoSemMeiosAdvertEquipesPossiveis = 1009
    DecisaoSemMeiosAdvertenciaEquipesRegioes = 1010

    NumeroMaximoRegistroConsulta = 1011
    BotoesTipoSocorro = 1012
    NumeroPadraoRegistroConsulta = 1013
    UtilizarCalculoDistanciaEquipes = 1014

    ''' <summary>
    ''' PARAMETROS PARA UTILIZAR COMPONENTE EXTERNO DE GERACAO DE LATITUDE E LONGITUDE
    ''' </summary>
    ''' <remarks></remarks>
    GEORefProvedor = 1015
    GEORefKey = 1016
    BotoesCID10 = 1017

    HorasPlantaoMovel = 1018
    DecisaoComunicarImediatamente = 1021

    ''' <summary>
    ''' PARAMETROS PARA CONTROLE DE LIMITES DE ACESSO EM APIS EXTERNAS.
    ''' </summary>
    ''' <remarks></remarks>
    GEORefLimiteDiario = 1022
    GEORefLimiteDiarioDW = 1023
    GEORefMinimoDisponivelDW = 1024
    TrackerIntervaloHistorico = 1025

    ''' <summary>
    ''' Diferença aceitável de data e hora que possa existir entre o servidor do SAPH e o
    ''' equipamento, para um evento que acontecer por GPS (Sincronização, Início de Transporte, etc).
    ''' </summary>
    ''' <remarks></remarks>
    EventosDataHoraTolerancia = 1026


    ''' <summary>
    ''' parametro para tornar obrigatoria a verificacao de veiculo (tabela-dinamica)
    ''' </summary>
    EquipeVerificacaoVeiculo = 1027
    GEORefAPPCode = 1028
    GeoRotasKey = 1030
    ''' <summary>
    ''' parametro do SaphWEB.cfg para habilitar o controle de Quilometragem pelo HERE
    ''' </summary>
    GeoCalcularDistanciaTransporte = 1031

    GeoAPIIdServerURI = 1032
    GeoAPICliente = 1033
    GeoAPISenhaCliente = 1034
    GeoAPIEscopo = 1035
    GeoAPIURI = 1036
    'Parâmetros para configuração dos Eventos GPS
    EventoGPSMargem = 1050
    EventoGPSIntervaloProcessamento = 1051
    EventoGPSPeriodoInicio = 1052
    EventoGPSPeriodoFim = 1053

    DespachoRapidoUtilizar = 1060
    DespachoRapidoGravidade = 1061
    DespachoRapidoTipoSocorro = 1062
    DespachoRapidoQuestionario = 1063
    DespachoRapidoQueixa = 1064

    Culture = 1100
    DBConnDW = 1101
    DBPasswordDW = 1102
    DBConnGPS = 1103
    DBPasswordGPS = 1104
    DBConnATI = 1107
    DBPasswordATI = 1108
    DBConnTEL = 1109
    DBPasswordTEL = 1110
    EventoPreenchimentoDataHoraManual = 1111
    ExibirOdometroEventos = 1112

    ''' <summary>
    ''' PARAMETRO QUE DEFINE A VISUALIZACAO POR PREFERENCIA, EXPOE NO TREEVIEW O ID DO ARQUIVO
    ''' </summary>
    VisualizarPorPreferencia = 1113

    ''' <summary>
    ''' PARAMETRO QUE DEFINE A VISUALIZACAO DE TELA DE FATURAMENTO DO CHAMADO
    ''' </summary>
    UtilizarFaturamentoChamado = 1114

    DBConnBeneficiarioOracle = 1115
    DBPasswordBenecificiarioOracle = 1116

    ''' <summary>
    ''' Comportamentos de Alertas do SaphWEB
    ''' </summary>
    ''' <remarks></remarks>
    AlertasDistanciaMovimento = 1200
    AlertasDistanciaParado = 1201
    AlertasDistanciaMaximaLocalExato = 1202
    AlertasDistanciaMaximaLocalProximo = 1203
    AlertasTempoParado = 1204
    AlertasTempoEmMovimento = 1205
    AlertasTempoMaximoParaComunicar = 1206
    AlertasTempoMaximoParaCiencia = 1207
    AlertasTempoMaximoParaDeslocar = 1208
    AlertasTempoMaximoNoDestino = 1210
    AlertasTempoSemInformacoesVeiculo = 1211
    AlertasTempoSemInformacoesDispositivo = 1212
    AlertasDistanciaMaximaVeiculoDispositivo = 1213
    AlertasTempoMaximoParaDecidir = 1214
    AlertasTempoMaximoParadoSemMotivo = 1216
    AlertasTempoMaximoDeslocandoSemMotivo = 1217
    AlertasCriticidade = 1218
    AlertasOrigemGeorreferenciamento = 1219
    AlertasTempoMaximoParaChegadaOrigem = 1220
    AlertasTempoMaximoParaChegadaDestino = 1221
    AlertasTempoMaximoParaChegadaBase = 1222

    ''' <summary>
    ''' Caneta Pincel do MAPA (Cores)
    ''' </summary>
    ''' <remarks></remarks>
    MapaCanetaPincelBases = 1250
    MapaCanetaPincelHospitais = 1251
    MapaCanetaPincelReferencias = 1252
    MapaCanetaPincelOrigem = 1253
    MapaCanetaPincelDestino = 1254
    MapaCanetaPincelRetorno = 1255
    MapaCanetaPincelGeo = 1256
    MapaCanetaPincelCentral = 1257
    MapaCanetaPincelForaAcao = 1258

    ''' <summary>
    ''' ajustar app pela cidade
    ''' </summary>
    UsarAPPAcionamento = 1300
    APP192MensagemInicial = 1303
    APP192ChamadoModelo = 1304
    APP192PermiteAtendimentoChat = 1305
    APP192MensagemEncerramento = 1309
    APP192TipoMidia = 1310
    APP192VideoDuracaoMaxima = 1311
    APP192VideoTamanhoMaximo = 1312
    APP192VideoQualidade = 1313
    APP192FCMCredencial = 1314
    APP192EmContingencia = 1315
    APP192EmContingenciaTelefones = 1316

    ''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' GRUPO: SISTEMA
    ' DESCRICAO: PARAMETROS DE COMPORTAMENTO DO SISTEMA
    ' INICIO: 1400
    ' FIM: 1499
    ' PRÓXIMO DISPONÍVEL: 1402
    ' NOTAS:
    ''''''''''''''''''''''''''''''''''''''''''''''''''''
    FluxoDesabilitarBotaoRetornar = 1400
    ''' <summary>
    ''' With FluxoDesabilitarBotaoRetornar at 1400, the group is filled up to 1401, which matches
    ''' the PRÓXIMO DISPONÍVEL of 1402 in the header. A new member here takes 1402, and the header
    ''' then moves to 1403.
    ''' </summary>
    FluxoMensagemQuebraOrdemEventos = 1401

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' PARAMETRO NO SERVICO INTEGRADO BLOG.CFG
    '
    ' Parametrização SAPHGestao
    ' INICIO: 1410
    ' FIM: 1419
    ' NOTAS:
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    SAPHGestaoTempoAtualizacao = 1410
    SAPHGestaoPeriodosAtendimentosExibidos = 1411
    SAPHGestaoPeriodoParaAtendimentos = 1412
    SAPHGestaoServicoDeTelefonia = 1413
    SAPHGestaoTempoLogin = 1414
    SAPHGestaoTempoAtualizacaoAmbulancia = 1415
    SAPHGestaoPeriodoAtualizacaoAmbulancia = 1416
    SAPHGestaoAutorizacaoAutomatica = 1417
    '*********************************************
    ' GRUPO: MATERIAIS
    ' DESCRICAO:
    ' INICIO: 1500
    ' FIM: 1599
    ' NOTAS:
    ' ========================================
    DBConnMAT = 1500
    DBPasswordMAT = 1501
    MateriaisIntervaloRemocoes = 1502


    ''' <summary>
    ''' GRUPO:PRESCRICOES
    ''' </summary>
    ''' <remarks></remarks>
    PrescricoesUtilizar = 1510
    PrescricoesUtilizarConsumno = 1511
    PrescricoesCheckListEquipe = 1512

    ''' <summary>
    ''' Boletim APH
    ''' </summary>
    ''' <remarks></remarks>
    BoletimAPHUtilizar = 1513
    BoletimAPHModoCliente = 1514
    BoletimAPHImpressaoFisica = 1515
    BoletimAPHEnvioEmail = 1516
    BoletimAPHTitulo = 1517
    BoletimAPHImpressaoDownload = 1518
    PrescricoesFechamentoDeConsumoAutomatico = 1519
    BoletimAPHLiberacaoNoLocal = 1520
    BoletimAPHConsistirRetorno = 1521
    BoletimAPHInformacoesDecisoes = 1522
    BoletimAPHSalvarNaDecisao = 1523
    OdometroMotivoAtendimento = 1524
    ''' <summary>
    ''' Tipos de avaliações exibidas no App durante o atendimento do PAF
    ''' </summary>
    ''' <remarks></remarks>
    BoletimAPHTipoDeAvaliacaoComAviso = 1525
    PrescricoesExibirProcedimentosPrescritos = 1526

    BoletimAPHLiberarEtapasAposTermo = 1527
    BoletimAPHObrigatoriedadeAvaliacaoTipo = 1528
    BoletimAPHEventosEnvioEmail = 1529
    BoletimAPHEquipeRegulacao = 1530

    ''' <summary>
    ''' SAPH PCR
    ''' </summary>
    ''' <remarks></remarks>
    PCRUtilizar = 1600
    PCRBrokerTag = 1601
    PCRFCMTopico = 1602
    PCRTiposSocorro = 1603
    PCRDistanciaAcionamento = 1604
    PCRTelefoneCentral = 1605
    PCRNomeAmigavel = 1606
    PCRTempoAcionamento = 1607

    PCRNotificacaoTituloAlerta = 1610
    PCRNotificacaoCorpoAlerta = 1611
    PCRNotificacaoTituloDesregistro = 1612
    PCRNotificacaoCorpoDesregistro = 1613
    PCRNotificacaoTituloAlertaIOS = 1614
    PCRNotificacaoCorpoAlertaIOS = 1615
    PCRFCMCredencial = 1616

    '' PARAMETRO DE CONEXAO COM BASE DE DADOS
    'GRUPO PARAMETROS CHECKLIST
    DBConnCHK = 1800
    DBPasswordCHK = 1801

    'GRUPO SAPH PACIENTES
    ChecklistUtilizar = 1802
    ChecklistAlertaDemora = 1803

    'MEU SOS UNIMED
    SOSUnimedMenorParametro = 2000
    SOSUnimedVendasOnline = 2001
    SOSUnimedAcompanhamentoEquipe = 2002
    SOSUnimedTipoMidia = 2003
    SOSUnimedPermitirGaleria = 2004
    SOSUnimedDownloadBoletim = 2005
    SOSUnimedInformacoesBoletim = 2006
    SOSUnimedChamarOutraPessoa = 2007
    SOSUnimedAceiteParticular = 2008
    SOSUnimedSugestaoCompra = 2009
    SOSUnimedTermosCondicoes = 2010
    SOSUnimedGravidadeExibida = 2011
    SOSUnimedDocumentoTermo = 2015
    SOSUnimedFCMCredencial = 2016
    SOS_Paciente_Particular_requisitar_ok_para_utilizacao_dos_dados_pelo_sos = 2017
    SOS_Paciente_Particular_tipo_cliente_que_abre_contract = 2018

    ''' <summary>
    ''' SOS Gestao.
    ''' </summary>
    ''' <remarks></remarks>
    SOSGestaoTempoAtualizacao = 2030
    SOSGestaoPeriodosAtendimentosExibidos = 2031
    SOSGestaoPeriodoParaAtendimentos = 2032
    SOSGestaoServicoDeTelefonia = 2033
    ''' <summary>
    ''' SOSUnimedMenorParametro (2000) and this member bound the block from 2000 to 2199. The
    ''' SOSGestao members 2030 to 2033 lie inside those bounds, so any range test between the two
    ''' includes them.
    ''' </summary>
    SOSUnimedMaiorParametro = 2199

    ''' <summary>
    ''' TELEFONIA
    ''' </summary>
    TelefoniaCapturarligaçãofilaentrada = 2200
    TelefoniaProxyWcf = 2201
    ''' <summary>
    '''  Ramal de Teleconferência
    ''' </summary>
    Teleconferencia = 2202

    ''' <summary>
    ''' BPA
    ''' </summary>
    ''' <remarks></remarks>
    BPANomeOrgaoOrigem = 2300
    BPASiglaOrgaoOrigem = 2301
    BPANomeOrgaoDestino = 2302
    BPAIndicadorOrgaoDestino = 2303
    BPACgcCpfPrestador = 2304
    BPAVersaoSIASUS = 2305
    SAPHMovelFCMCredencial = 2400

    ''' <summary>
    ''' TORVILIA
    ''' </summary>
    ''' <remarks></remarks>
    TorviliaRedeAssistencialUtilizar = 3001
    TorviliaRedeAssistencialIdServerURI = 3002
    TorviliaRedeAssistencialCliente = 3003
    TorviliaRedeAssistencialSenhaCliente = 3004
    TorviliaRedeAssistencialEscopo = 3005
    TorviliaRedeAssistencialURI = 3006

    TorviliaCorreiosAPIIdServerURI = 3012
    TorviliaCorreiosAPICliente = 3013
    TorviliaCorreiosAPISenhaCliente = 3014
    TorviliaCorreiosAPIEscopo = 3015
    TorviliaCorreiosAPIURI = 3016

    TorviliaCnesAPIIdServerURI = 3022
    TorviliaCnesAPICliente = 3023
    TorviliaCnesAPISenhaCliente = 3024
    TorviliaCnesAPIEscopo = 3025
    TorviliaCnesAPIURI = 3026

    TorviliaEncaminhamentosTempoVisualizacao = 3030

    TorviliaReferenciasUtilizar = 3040
    TorviliaRestricoesUtilizar = 3041
    TorviliaEncaminhamentosUtilizar = 3042
    TorviliaServicosApoioUtilizar = 3043

    ''' <summary>
    ''' ALTERACOES EM CHAMADOS
    ''' </summary>
    ''' <remarks></remarks>
    ChamadosConfirmacaoEnderecoRecepcao = 4001
    ChamadosUtilizarSAPHGtLocAPI = 4002

    SAPHGtLocAPIRaioLimite = 4101
    SAPHGtLocApiTempoLimite = 4102
    SAPHGtLocApiCliente = 4103
    SAPHGtLocApiSenhaCliente = 4104
    SAPHGtLocApiEscopo = 4105
    SAPHGtLocApiIdServerURI = 4106
    SAPHGtLocApiURI = 4107
    SAPHGtLocApiLogHabilitado = 4108
    SAPHGtLocApiIntervaloProcessamentoLog = 4109

    ''''''''''''''''''''''''''''''''''''''''''''''''''
    ' GRUPO: DIVERSOS
    ' DESCRICAO: PROXY, TELEFONIA, EVENTOS, DECISAO, GEOCODER E SERVICOS
    ' INICIO: 5000
    ' FIM: 5099
    ' NOTAS:
    ''''''''''''''''''''''''''''''''''''''''''''''''''
    Proxy = 5000
    ProxyUser = 5001
    ProxyPassword = 5002
    ProxyDomain = 5003
    TelefoniaProvedor = 5004
    CDOPApuraConsumoMateriais = 5005
    CDOPApuraConsumoMateriaisEncerramento = 5006
    CODTIPOCLICLIENTE = 5007
    IACBloqueio = 5008
    Protocolo_Decisoes_Segunda_Decisao = 5009
    DiferencaMaximaMinutosEventosSmartphone = 5010
    CodEventosPontoDeParadaPainelDeControle = 5011
    MotivosComPontoDeParada = 5012
    AtivarGPS = 5013
    ComunicarTodaOcorrenciaParaPainel = 5014
    SaphMovel_AcessoEventoDeRecebimento = 5015
    Atendimento_ExibeMsnNãoationarViaASeguimentoChamado = 5016
    ParToleranciaIntegrante = 5017
    IdConsultaHospSOS2 = 5018
    IdAreaProcedimentoCobertura = 5019
    CodigoGrupoEventoDropEstendido = 5020
    TempoEncaminhamentoMobile = 5021
    GeocoderLimiteGeocodefarmV3 = 5022
    GeocoderLimiteDeUsoPorDia = 5023
    ServicoUsaCliente = 5024
    ObtemInfoCliente = 5025
    PacienteExistenteTransporte = 5026
    PacienteExistenteSocorro = 5027
    BoletimSalvaComoPendente = 5028
    RegraDiversos = 5029
    BaseDespachoRegiao = 5030
    EquipeEspecializadaServico = 5031
    EquipeGeralServico = 5032
    MotivoIntermunicipal = 5033
End Enum

''' <summary>
''' [Decimal] needs brackets because Decimal is a Visual Basic keyword. On Texto, Bit, Radio and
''' Combo the brackets are allowed but change nothing. Values are explicit, so sorting the lines
''' alphabetically would not renumber them.
''' </summary>
Public Enum eTipoQuestao

    'coloque sempre em ordem alfabetica
    [Texto] = 1
    Inteiro = 2
    [Decimal] = 3
    [Bit] = 4
    [Radio] = 5
    [Combo] = 6
    SelecaoMultipla = 7
    TextoLongo = 8
    BitDetalhado = 9
End Enum

''' <summary>
''' These numbers do not line up with the questionnaire members of eTradutorTipo. ViasAereas is 2
''' here while QuestionarioVias is 16, and Exposicao is 4 here while QuestionarioExposicao is 15.
''' Converting between the two needs a member-by-member mapping; adding a fixed offset gives the
''' wrong member.
''' </summary>
Public Enum eQuestionario_Tipo
    EstadoDeConsciencia = 1
    ViasAereas = 2
    Pulso = 3
    Exposicao = 4
End Enum

''' <summary>
''' No member exists for 5. The values are grouped roughly in tens by area: the 30s for
''' decision, the 40s for reception, the 50s for calls, the 60s for prescription and the 70s for the
''' APH bulletin.
''' </summary>
Public Enum eTiposValorParametro
    Inteiro = 1
    Texto = 2
    [Bit] = 3
    Data = 4
    TextoLongo = 6
    Arquivo = 7
    Procurador = 8
    ListaCodigos = 9
    QuestionarioRegulacao = 10
    ListaEventos = 11
    ScriptSQL = 12
    ListaEventosNaoPermiteAlteracaoDestino = 13
    ListaEventosDestino = 14
    MapaCanetaPincel = 20
    CriticidadeAlertas = 21
    AlertaGeorrefOrigem = 22
    DecisaoBotoesTiposSocorro = 30
    DecisaoSemMeiosAdvertenciaEquipesDisponiveis = 31
    DecisaoSemMeiosAdvertenciaEquipesPossíveis = 32
    RecepcaoComRegulacaoInformacoes = 40
    RecepcaoComRegulacaoServicos = 41
    ChamadosMotivosExibidosEmAndamento = 50
    ChamadosMotivosParaInformacoes = 51
    PrescricaoRegistroConsumo = 60
    PrescricaoChecklistEquipe = 61
    BoletimAPHModoCliente = 70
    BoletimAPHTitulo = 71
    ''' <summary>
    ''' Para Liberar o APH via Titular
    ''' </summary>
    ''' <remarks></remarks>
    BoletimAPHTipoDeAvaliacaoComAviso = 72
    ''' <summary>
    ''' Para Liberar o APH via Tela do Médico
    ''' </summary>
    ''' <remarks></remarks>
    BoletimAPHLiberarEtapasAposTermo = 73
    BoletimAPHObrigatoriedadeAvaliacaoTipo = 74
    ListaHospitais = 80
    TiposSocorro = 81
    App192TipoMidia = 99
    ImagemVideo = 100
    TextoGravidades = 101
    TipoCliente = 102
    TipoSolicitante = 103
    TipoSocorro = 104
    Gravidade = 105
    Acionamento = 106
    PadraoQuestionarioDecisao = 107
    VinculoLogradouros = 108
    ListaFuncoesProfissionais = 109
End Enum
