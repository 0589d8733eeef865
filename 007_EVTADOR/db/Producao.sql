-- Database Producao (eDatabases.Producao): the main database.
-- Only the tables and columns that the code's SQL names.

CREATE TABLE PAISES (
    COD_PAIS int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    NOME varchar(40) NOT NULL,
    ATIVO bit NULL,
    TSTAMP timestamp NOT NULL,
    CONSTRAINT AK1_PAISES UNIQUE (NOME)
)
GO

CREATE TABLE ESTADOS (
    COD_ESTADO int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    COD_PAIS int NULL REFERENCES PAISES (COD_PAIS),
    NOME varchar(40) NOT NULL,
    UF varchar(2) NULL,
    ATIVO bit NULL,
    TSTAMP timestamp NOT NULL,
    CONSTRAINT AK1_ESTADOS UNIQUE (NOME)
)
GO

CREATE TABLE CIDADES (
    COD_CIDADE int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    COD_ESTADO int NULL REFERENCES ESTADOS (COD_ESTADO),
    NOME varchar(50) NOT NULL,
    ATIVO bit NULL,
    TSTAMP timestamp NOT NULL,
    CONSTRAINT AK1_CIDADES UNIQUE (COD_ESTADO, NOME)
)
GO

CREATE TABLE BAIRROS (
    COD_BAIRRO int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    COD_CIDADE int NULL REFERENCES CIDADES (COD_CIDADE),
    NOME varchar(50) NOT NULL,
    ATIVO bit NULL,
    TSTAMP timestamp NOT NULL,
    CONSTRAINT AK1_BAIRROS UNIQUE (COD_CIDADE, NOME)
)
GO

CREATE TABLE LOGRADOUROS (
    COD_LOGRA int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    NOME varchar(140) NOT NULL,
    TIPO varchar(26) NULL,
    TITULOS varchar(100) NULL,
    CONSTRAINT AK1_LOGRADOUROS UNIQUE (NOME, TIPO, TITULOS)
)
GO

CREATE TABLE CLIENTES (
    COD_CLIENTE varchar(25) NOT NULL PRIMARY KEY,
    COD_SINGULAR int NULL,
    NOME varchar(100) NULL
)
GO

CREATE TABLE ENDERECOS (
    COD_END int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    COD_CLIENTE varchar(25) NULL,
    TIPO_ENDERECO int NULL,
    ENDERECO varchar(100) NULL,
    NUMERAL varchar(10) NULL,
    COMPLEMENTO varchar(500) NULL,
    COD_BAIRRO int NULL REFERENCES BAIRROS (COD_BAIRRO),
    BAIRRO varchar(50) NULL,
    CIDADE varchar(50) NULL,
    UF varchar(2) NULL,
    PAIS varchar(40) NULL,
    CEP varchar(8) NULL,
    REFERENCIA varchar(100) NULL,
    DESCRICAO varchar(60) NULL
)
GO

CREATE TABLE REFERENCIAS (
    COD_REFERENCIA int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    COD_CIDADE int NULL REFERENCES CIDADES (COD_CIDADE),
    COD_BAIRRO int NULL REFERENCES BAIRROS (COD_BAIRRO),
    NOME varchar(100) NOT NULL,
    ENDERECO varchar(100) NULL,
    NUMERAL varchar(10) NULL,
    INFO_GPS varchar(max) NULL,
    ATIVO bit NULL,
    TSTAMP timestamp NOT NULL,
    CONSTRAINT AK1_REFERENCIAS UNIQUE (NOME, COD_CIDADE)
)
GO

CREATE TABLE CENTRAIS (
    COD_CENTRAL int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    NOME varchar(60) NOT NULL,
    RAZAO_SOCIAL varchar(100) NULL,
    CNPJ varchar(25) NULL,
    IE varchar(25) NULL,
    ENDERECO varchar(100) NULL,
    NUMERAL varchar(10) NULL,
    COD_BAIRRO int NULL REFERENCES BAIRROS (COD_BAIRRO),
    TELEFONE varchar(11) NULL,
    LOGOTIPO image NULL,
    PADRAO bit NULL,
    ATIVO bit NULL,
    CNES varchar(7) NULL,
    INFO_GPS varchar(max) NULL,
    TSTAMP timestamp NOT NULL,
    CONSTRAINT AK1_CENTRAIS UNIQUE (NOME)
)
GO

CREATE TABLE PARAMETROS (
    COD_PARAMETRO int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    COD_CENTRAL int NULL,
    TIPO_PARAMETRO int NOT NULL,
    NOME varchar(50) NULL,
    DESCRICAO varchar(500) NULL,
    ESPECIFICO bit NULL,
    LIMITE_CHARS int NULL,
    TIPO_VALOR int NULL,
    VALOR_BIT bit NULL,
    VALOR_DATE datetime NULL,
    VALOR_INT int NULL,
    VALOR_STRING varchar(4000) NULL,
    VALOR_TEXT text NULL,
    VALOR_IMAGE image NULL,
    TSTAMP timestamp NOT NULL,
    CONSTRAINT AK1_PARAMETROS UNIQUE (COD_CENTRAL, TIPO_PARAMETRO)
)
GO

CREATE TABLE REGIOES_LOCAIS (
    COD_REGIAO_LOCAL int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    COD_REGIAO int NOT NULL,
    COD_BAIRRO int NOT NULL REFERENCES BAIRROS (COD_BAIRRO),
    TSTAMP timestamp NOT NULL
)
GO

CREATE TABLE PESSOAS_REGIOES (
    COD_PESSOA int NOT NULL,
    COD_REGIAO int NOT NULL,
    PRIMARY KEY (COD_PESSOA, COD_REGIAO)
)
GO

CREATE TABLE SOS_FAVORITOS_CIDADES (
    COD_CIDADE int NOT NULL PRIMARY KEY REFERENCES CIDADES (COD_CIDADE)
)
GO

-- The other databases' connections (BOUtil.InicializaBancos: InicializaTEL, InicializaDW, InicializaGPS,
-- InicializaATI, InicializaMAT, InicializaCHK), pointed at the SQL Server stand-in, with the database's
-- name as user. $(STUB_SQL_PORT) is a sqlcmd scripting variable (sqlcmd takes it from the environment).
-- The passwords are decoded by BOSeguranca.Decodifica (the ATI one is used as stored): the same value
-- as the registry's DBPassword (stubs/start.sh).
INSERT INTO PARAMETROS (TIPO_PARAMETRO, NOME, TIPO_VALOR, VALOR_STRING) VALUES
    (1101, 'DBConnDW', 2, 'User Id=DataWarehouse;Data Source=127.0.0.1,$(STUB_SQL_PORT);Connect Timeout=30;'),
    (1102, 'DBPasswordDW', 2, 'mCoEBk1YMe4Z4Dc1TccULQ=='),
    (1103, 'DBConnGPS', 2, 'User Id=GPS;Data Source=127.0.0.1,$(STUB_SQL_PORT);Connect Timeout=30;'),
    (1104, 'DBPasswordGPS', 2, 'mCoEBk1YMe4Z4Dc1TccULQ=='),
    (1107, 'DBConnATI', 2, 'User Id=AutotrackIntegra;Data Source=127.0.0.1,$(STUB_SQL_PORT);Connect Timeout=30;'),
    (1108, 'DBPasswordATI', 2, 'saph'),
    (1109, 'DBConnTEL', 2, 'User Id=TEL;Data Source=127.0.0.1,$(STUB_SQL_PORT);Connect Timeout=30;'),
    (1110, 'DBPasswordTEL', 2, 'mCoEBk1YMe4Z4Dc1TccULQ=='),
    (1500, 'DBConnMAT', 2, 'User Id=MAT;Data Source=127.0.0.1,$(STUB_SQL_PORT);Connect Timeout=30;'),
    (1501, 'DBPasswordMAT', 2, 'mCoEBk1YMe4Z4Dc1TccULQ=='),
    (1800, 'DBConnCHK', 2, 'User Id=CHK;Data Source=127.0.0.1,$(STUB_SQL_PORT);Connect Timeout=30;'),
    (1801, 'DBPasswordCHK', 2, 'mCoEBk1YMe4Z4Dc1TccULQ==')
GO

-- The outside APIs' settings, pointed at the HTTP stand-in (stubs/Http, port $(STUB_HTTP_PORT)) and its identity
-- server's client "backoffice": geocoding through GeoAPI (provider 6) with its daily quota, the route key, the
-- phone-location API and its log queue, the Sensedia beneficiary API and the health-network, postal and CNES APIs
-- of Torvilia (the Torvilia switches stay off). The client secrets are stored as the code reads them: encrypted
-- with each class's own Cryptography password.
INSERT INTO PARAMETROS (TIPO_PARAMETRO, NOME, TIPO_VALOR, VALOR_INT) VALUES
    (1015, 'GEORefProvedor', 1, 6),
    (1022, 'GEORefLimiteDiario', 1, 1000),
    (1023, 'GEORefLimiteDiarioDW', 1, 300),
    (1024, 'GEORefMinimoDisponivelDW', 1, 50),
    (4101, 'SAPHGtLocAPIRaioLimite', 1, 500),
    (4102, 'SAPHGtLocApiTempoLimite', 1, 10),
    (4109, 'SAPHGtLocApiIntervaloProcessamentoLog', 1, 1)
GO
INSERT INTO PARAMETROS (TIPO_PARAMETRO, NOME, TIPO_VALOR, VALOR_BIT) VALUES
    (4002, 'ChamadosUtilizarSAPHGtLocAPI', 3, 1),
    (4108, 'SAPHGtLocApiLogHabilitado', 3, 1)
GO
INSERT INTO PARAMETROS (TIPO_PARAMETRO, NOME, TIPO_VALOR, VALOR_STRING) VALUES
    (1030, 'GeoRotasKey', 2, 'chave-rotas-local'),
    (1032, 'GeoAPIIdServerURI', 2, 'http://127.0.0.1:$(STUB_HTTP_PORT)/ids'),
    (1033, 'GeoAPICliente', 2, 'backoffice'),
    (1034, 'GeoAPISenhaCliente', 2, 'YqrL+NtZ2W7cFCiKmduRfEXnuR4gWfNk'),
    (1035, 'GeoAPIEscopo', 2, 'geoapi'),
    (1036, 'GeoAPIURI', 2, 'http://127.0.0.1:$(STUB_HTTP_PORT)/geoapi'),
    (4103, 'SAPHGtLocApiCliente', 2, 'backoffice'),
    (4104, 'SAPHGtLocApiSenhaCliente', 2, '8L3+TsKO9imclGjGjR+eP+vMvLo33reW'),
    (4105, 'SAPHGtLocApiEscopo', 2, 'gtloc'),
    (4106, 'SAPHGtLocApiIdServerURI', 2, 'http://127.0.0.1:$(STUB_HTTP_PORT)/ids'),
    (4107, 'SAPHGtLocApiURI', 2, 'http://127.0.0.1:$(STUB_HTTP_PORT)/gtloc'),
    (212, 'UnimedSensediaAPIURI', 2, 'http://127.0.0.1:$(STUB_HTTP_PORT)/sensedia'),
    (213, 'UnimedSensediaAPICliente', 2, 'backoffice'),
    (214, 'UnimedSensediaAPISenhaCliente', 2, 'hZeV6ltmwLZaAZOCHZ75gbvO67ecNKPZ'),
    (3002, 'TorviliaRedeAssistencialIdServerURI', 2, 'http://127.0.0.1:$(STUB_HTTP_PORT)/ids'),
    (3003, 'TorviliaRedeAssistencialCliente', 2, 'backoffice'),
    (3004, 'TorviliaRedeAssistencialSenhaCliente', 2, '2q7mKG3LU9aoOZGtvU9dzz2TgO/UxE68'),
    (3005, 'TorviliaRedeAssistencialEscopo', 2, 'redeassistencial'),
    (3006, 'TorviliaRedeAssistencialURI', 2, 'http://127.0.0.1:$(STUB_HTTP_PORT)/rede'),
    (3012, 'TorviliaCorreiosAPIIdServerURI', 2, 'http://127.0.0.1:$(STUB_HTTP_PORT)/ids'),
    (3013, 'TorviliaCorreiosAPICliente', 2, 'backoffice'),
    (3014, 'TorviliaCorreiosAPISenhaCliente', 2, '2q7mKG3LU9aoOZGtvU9dzz2TgO/UxE68'),
    (3015, 'TorviliaCorreiosAPIEscopo', 2, 'correios'),
    (3016, 'TorviliaCorreiosAPIURI', 2, 'http://127.0.0.1:$(STUB_HTTP_PORT)/correios'),
    (3022, 'TorviliaCnesAPIIdServerURI', 2, 'http://127.0.0.1:$(STUB_HTTP_PORT)/ids'),
    (3023, 'TorviliaCnesAPICliente', 2, 'backoffice'),
    (3024, 'TorviliaCnesAPISenhaCliente', 2, '2q7mKG3LU9aoOZGtvU9dzz2TgO/UxE68'),
    (3025, 'TorviliaCnesAPIEscopo', 2, 'cnes'),
    (3026, 'TorviliaCnesAPIURI', 2, 'http://127.0.0.1:$(STUB_HTTP_PORT)/cnes')
GO

CREATE TABLE GEOCODER_CONTADOR (
    COD_GC int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    DATA datetime NOT NULL,
    PESQUISAS int NULL,
    PESQUISAS_DW int NULL,
    TSTAMP timestamp NOT NULL,
    CONSTRAINT AK1_GEOCODER_CONTADOR UNIQUE (DATA)
)
GO

CREATE TABLE LOG_INTEGRACAO_GTLOC (
    COD_LOG_INTEGRACAO int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    COD_LIGACAO int NOT NULL,
    NUMERO_TENTATIVA int NULL,
    DT_HR_REQUISICAO_GTLOC datetime NULL,
    DT_HR_RETORNO_GTLOC datetime NULL,
    SUCESSO_GTLOC bit NULL,
    ERRO_GTLOC varchar(4000) NULL,
    DT_HR_REQUISICAO_GEOAPI datetime NULL,
    DT_HR_RETORNO_GEOAPI datetime NULL,
    SUCESSO_GEOAPI bit NULL,
    RETORNOU_ENDERECO_GEOAPI bit NULL,
    ERRO_GEOAPI varchar(4000) NULL,
    LATITUDE decimal(18,8) NULL,
    LONGITUDE decimal(18,8) NULL,
    RAIO decimal(12,2) NULL,
    ESTACAO varchar(100) NULL,
    COD_USUARIO int NULL,
    TSTAMP timestamp NOT NULL
)
GO

CREATE TABLE CHAMADOS_GTLOC (
    COD_CHAMADO_GTLOC int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    COD_CHAMADO int NOT NULL,
    LATITUDE float NOT NULL,
    LONGITUDE float NOT NULL,
    RAIO decimal(12,2) NOT NULL,
    CIDADE varchar(500) NULL,
    BAIRRO varchar(500) NULL,
    LOGRADOURO varchar(1000) NULL,
    NUMERAL varchar(300) NULL,
    TSTAMP timestamp NOT NULL
)
GO

CREATE TABLE PARAMETROS_ESTACOES (
    COD_PE int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    DESCRICAO varchar(500) NULL,
    ESTACAO varchar(100) NOT NULL,
    NOME varchar(50) NULL,
    TIPO_PARAMETRO int NOT NULL,
    TIPO_VALOR int NULL,
    UNICO bit NULL,
    VALOR_BIT bit NULL,
    VALOR_DATE datetime NULL,
    VALOR_INT int NULL,
    VALOR_STRING varchar(4000) NULL,
    TSTAMP timestamp NOT NULL,
    CONSTRAINT AK1_PARAMETROS_ESTACOES UNIQUE (ESTACAO, TIPO_PARAMETRO)
)
GO

CREATE TABLE BANDEIRAS (
    COD_BAND int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    COD_CA int NULL,
    DESCRICAO varchar(500) NULL,
    FLAG_OFF image NULL,
    FLAG_ON image NOT NULL,
    NOME varchar(50) NOT NULL,
    SQLBANDEIRA varchar(4000) NULL,
    POSICAO int NOT NULL
)
GO

CREATE TABLE EQUIPES (
    COD_EQUIPE int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CELLPHONE varchar(50) NULL,
    COD_BASE int NULL,
    COD_CENTRAL int NULL,
    COD_EVENTO int NULL,
    COD_EVENTO_URGENCIA int NULL,
    COD_TIPO_EQUIPE int NULL,
    COD_VEICULO int NULL,
    COD_EVENTO_SELECAO int NULL,
    FCM_REGISTRATION_ID varchar(500) NULL,
    GCM_REGISTRATION_ID varchar(500) NULL,
    MISSION_ID int NULL,
    NOME varchar(50) NOT NULL,
    SITUACAO int NULL,
    DESCRICAO_EVENTO varchar(500) NULL,
    COD_SERVICO_APOIO int NULL,
    URL varchar(500) NULL,
    GPS_ID varchar(50) NULL,
    GPS_IP varchar(50) NULL,
    CNES varchar(7) NULL,
    SAPHMOVEL_SISTEMA int NULL,
    TSTAMP timestamp NOT NULL
)
GO

CREATE TABLE EVENTOS (
    COD_EVENTO int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    COD_DECISAO int NULL,
    COD_EQUIPE int NOT NULL,
    COD_USUARIO int NOT NULL,
    COMBUSTIVEL money NULL,
    CONFIRMADO datetime NULL,
    DATAHORA datetime NOT NULL,
    DESCRICAO varchar(4000) NULL,
    ERRO_RECEBIDO int NULL,
    EVENTO int NOT NULL,
    ODOMETRO int NULL,
    ORIGEM_EVENTO int NULL,
    DATAHORA_BANCO datetime NULL,
    DATAHORA_ENVIO_SMARTPHONE datetime NULL,
    METODO_ENVIO_SMARTPHONE int NULL,
    SUCESSO_ENVIO_SMARTPHONE bit NULL,
    DATAHORA_RECEBIMENTO_SMARTPHONE datetime NULL,
    SITUACAO_EQUIPE int NULL,
    TSTAMP timestamp NOT NULL
)
GO

CREATE TABLE ALERTAS_TERCEIRIZADAS (
    COD_ALERTA_TERCEIRIZADA int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    COD_CHAMADO int NOT NULL,
    TIPO_ALERTA int NOT NULL,
    DATAHORA datetime NOT NULL,
    DATAHORA_FIM datetime NULL,
    NAO_PERTURBAR bit NOT NULL,
    STATUS int NOT NULL
)
GO

CREATE TABLE SOS_ATUALIZACOES (
    TIPO int NOT NULL PRIMARY KEY,
    DATAHORA datetime NULL
)
GO
-- One row a type of BOSOSAtualizacao.eSOSTipoAtualizacao (Cidades, IndiqueAmigo, SatisfacaoQuestoes,
-- Parametros): MarcaAtualizacao only updates them.
INSERT INTO SOS_ATUALIZACOES (TIPO, DATAHORA) VALUES (1, GETDATE()), (2, GETDATE()), (3, GETDATE()), (4, GETDATE())
GO

CREATE TABLE CORREIOS_LOCALIDADES (
    LOC_NU int NOT NULL PRIMARY KEY,
    UFE_SG char(2) NOT NULL,
    LOC_NU_SUB int NULL,
    MUN_NU int NULL,
    LOC_NO varchar(72) NOT NULL,
    LOC_IN_TIPO_LOC char(1) NULL
)
GO

CREATE TABLE CORREIOS_LOGRADOUROS (
    LOG_NU int NOT NULL PRIMARY KEY,
    UFE_SG char(2) NOT NULL,
    LOC_NU int NOT NULL,
    MUN_NU int NULL,
    BAI_NU int NULL,
    BAI_NO varchar(72) NULL,
    LOG_NO varchar(100) NOT NULL,
    TLO_TX varchar(36) NULL
)
GO

CREATE TABLE TORVILIA_ES (
    COD_TORVILIA_ES int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    COD_HOSPITAL int NOT NULL,
    CNES varchar(7) NOT NULL,
    ID_ES_PORTA_ENTRADA uniqueidentifier NULL,
    CONSTRAINT AK1_TORVILIA_ES UNIQUE (COD_HOSPITAL)
)
GO

CREATE TABLE TORVILIA_ENCAMINHAMENTOS (
    COD_TORVILIA_ENCAMINHAMENTO int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ACAO int NULL,
    COD_DECISAO int NULL,
    COD_HOSPITAL int NULL,
    COD_PACIENTE int NOT NULL,
    CNES varchar(7) NULL,
    ERROS int NULL,
    ID_ESPECIALIDADE uniqueidentifier NULL,
    ID_HABILITACAO uniqueidentifier NULL,
    ID_HABILITACAO_GRUPO uniqueidentifier NULL,
    ID_ENCAMINHAMENTO uniqueidentifier NULL,
    HORARIO_REGISTRO datetime NULL,
    HORARIO_SINCRONISMO datetime NULL,
    MENSAGEM varchar(4000) NULL,
    CONSTRAINT AK1_TORVILIA_ENCAMINHAMENTOS UNIQUE (COD_PACIENTE)
)
GO

CREATE TABLE TORVILIA_RESTRICOES (
    COD_TORVILIA_RESTRICAO int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ACAO int NULL,
    COD_EQUIPE int NOT NULL,
    COD_EVENTO int NOT NULL,
    COD_EVENTO_REMOCAO int NULL,
    ERROS int NULL,
    ID_RESTRICAO uniqueidentifier NULL,
    HORARIO_REGISTRO datetime NULL,
    HORARIO_SINCRONISMO datetime NULL,
    MENSAGEM varchar(4000) NULL
)
GO

CREATE TABLE TORVILIA_INCIDENTES (
    COD_TORVILIA_INCIDENTE int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EMAIL_ENVIADO datetime NULL,
    HORARIO datetime NOT NULL,
    OBSERVACOES varchar(4000) NULL,
    OCORRENCIAS int NULL,
    REFERENCIA varchar(200) NOT NULL,
    TIPO int NOT NULL
)
GO

CREATE TABLE TORVILIA_BAIRROS (
    COD_TORVILIA_BAIRRO int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    COD_BAIRRO int NOT NULL,
    BAIRRO int NOT NULL,
    SINONIMO bit NULL
)
GO

CREATE TABLE TORVILIA_MUNICIPIOS (
    COD_TORVILIA_MUNICIPIO int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    COD_CIDADE int NOT NULL,
    COD_LOCALIDADE int NULL,
    MUNICIPIO int NOT NULL,
    SINONIMO bit NULL
)
GO

CREATE TABLE TORVILIA_CID10 (
    COD_TORVILIA_CID10 int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    COD_CID10 int NOT NULL,
    ID_ESPECIALIDADE uniqueidentifier NULL,
    ID_HABILITACAO uniqueidentifier NULL,
    ID_HABILITACAO_GRUPO uniqueidentifier NULL
)
GO

CREATE TABLE TORVILIA_TIPOS_SOCORRO (
    COD_TORVILIA_TIPO_SOCORRO int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    COD_TS int NOT NULL,
    ID_ESPECIALIDADE uniqueidentifier NULL,
    ID_HABILITACAO uniqueidentifier NULL,
    ID_HABILITACAO_GRUPO uniqueidentifier NULL
)
GO

CREATE TABLE TORVILIA_COMPLEXIDADES_GRAVIDADES (
    COD_TORVILIA_COMPLEXIDADE_GRAVIDADE int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    GRAVIDADE int NOT NULL,
    ID_COMPLEXIDADE uniqueidentifier NOT NULL
)
GO

CREATE TABLE TORVILIA_PROCEDIMENTOS (
    COD_TORVILIA_PROCEDIMENTO int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    MOTIVO int NOT NULL,
    PROCEDIMENTO varchar(20) NOT NULL,
    EQUIPE_MEDICALIZADA bit NOT NULL
)
GO

CREATE TABLE TORVILIA_CHAMADOS (
    COD_CHAMADO int NOT NULL PRIMARY KEY,
    ID_ABERTURA uniqueidentifier NOT NULL
)
GO

CREATE TABLE LOCAIS (
    COD_LOCAL int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    APRESENTAR int NULL,
    COD_AMB int NULL,
    COD_BAIRRO int NULL,
    COD_CHAMADO int NULL,
    COD_HOSPITAL int NULL,
    COD_SETUP int NULL,
    COD_TRANSP_AEREO int NULL,
    CONTATO varchar(100) NULL,
    CONTATO_FAMILIAR bit NULL,
    CRM_MEDICO varchar(20) NULL,
    CUSTO_AEREA money NULL,
    CUSTO_EQUIPE money NULL,
    DATAHORA datetime NULL,
    DATAHORA_PREVISTA datetime NULL,
    DATAHORA_SENHA_LEITO datetime NULL,
    ENDERECO varchar(200) NULL,
    ENDERECO_CONFIRMADO bit NULL,
    EQUIPES_RESERVADAS bit NULL,
    FAMILIAR varchar(100) NULL,
    FONE_AEREA varchar(50) NULL,
    FONE_CONTATO varchar(50) NULL,
    FONE_EQUIPE varchar(50) NULL,
    FONE_FAMILIAR varchar(50) NULL,
    FONE_MEDICO varchar(50) NULL,
    FONTE_ENDERECO int NULL,
    FONE_RESP_CONFIRMADO varchar(50) NULL,
    GPS_PRECISAO varchar(50) NULL,
    GPS_QUALIDADE int NULL,
    HORA_FIM datetime NULL,
    HORA_INICIO datetime NULL,
    LEITO varchar(50) NULL,
    LEITO_CONFIRMADO bit NULL,
    MEDICO varchar(100) NULL,
    NUMERAL varchar(20) NULL,
    ORIENTACOES varchar(4000) NULL,
    REAGENDAVEL bit NULL,
    REFERENCIA varchar(500) NULL,
    RESP_CONFIRMADO varchar(100) NULL,
    RETORNAR int NULL,
    UTILIZAR_AEREA bit NULL,
    UTILIZAR_EQUIPE bit NULL,
    GPS_SITUACAO int NULL,
    SENHA_LEITO_DESTINO varchar(50) NULL,
    INFO_GPS varchar(4000) NULL,
    TSTAMP timestamp NOT NULL
)
GO

CREATE TABLE HOSPITAIS (
    COD_HOSPITAL int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ATIVO bit NULL,
    COD_BAIRRO int NULL,
    COD_INFO_HOSPITAL int NULL,
    COD_USUARIO int NULL,
    CONTADOR_USO int NULL,
    EMAILS varchar(500) NULL,
    ENDERECO varchar(200) NULL,
    HORA_FIM datetime NULL,
    HORA_INICIO datetime NULL,
    LEITOS int NULL,
    NOME varchar(100) NOT NULL,
    NUMERAL varchar(20) NULL,
    REFERENCIA varchar(500) NULL,
    SIGLA varchar(20) NULL,
    TIPO_HOSPITAL int NULL,
    VAGAS_EMERGENCIA int NULL,
    CNES varchar(7) NULL,
    INFO_GPS varchar(4000) NULL,
    TSTAMP timestamp NOT NULL
)
GO

CREATE TABLE USUARIOS (
    COD_USUARIO int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ATIVO bit NULL,
    COD_PESSOA int NULL,
    LOGIN varchar(50) NOT NULL,
    SENHA varchar(200) NULL,
    TSTAMP timestamp NOT NULL,
    CONSTRAINT AK1_USUARIOS UNIQUE (LOGIN)
)
GO

CREATE TABLE TELEFONES (
    COD_FONE int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    COD_BAIRRO int NULL,
    COD_CLIENTE varchar(20) NULL,
    COD_EQUIPE int NULL,
    COMPLEMENTO varchar(100) NULL,
    DDD varchar(4) NULL,
    DESCRICAO varchar(200) NULL,
    ENDERECO varchar(200) NULL,
    NUMERAL varchar(20) NULL,
    NUMERO varchar(20) NULL,
    TIPO_TELEFONE int NULL,
    BAIRRO6 varchar(72) NULL,
    CIDADE6 varchar(72) NULL,
    COD_HOSPITAL int NULL
)
GO
