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
