-- Database DataWarehouse (eDatabases.DataWarehouse): history copies of the catalogue tables, which
-- the DB classes write as <UserDW>.dbo.TABLE (or SAPH_Historico.<UserDW>.dbo.TABLE over a linked
-- server), so the DW connection's user names this database. Keys are copied from Producao.

CREATE TABLE PAISES (
    COD_PAIS int NOT NULL PRIMARY KEY,
    NOME varchar(40) NULL,
    ATIVO bit NULL
)
GO

CREATE TABLE ESTADOS (
    COD_ESTADO int NOT NULL PRIMARY KEY,
    COD_PAIS int NULL,
    NOME varchar(40) NULL,
    UF varchar(2) NULL,
    ATIVO bit NULL
)
GO

CREATE TABLE CIDADES (
    COD_CIDADE int NOT NULL PRIMARY KEY,
    COD_ESTADO int NULL,
    NOME varchar(50) NULL,
    ATIVO bit NULL
)
GO

CREATE TABLE BAIRROS (
    COD_BAIRRO int NOT NULL PRIMARY KEY,
    COD_CIDADE int NULL,
    NOME varchar(50) NULL,
    ATIVO bit NULL
)
GO

-- History copies of the neighbourhoods seeded in Producao.sql.
INSERT INTO PAISES (COD_PAIS, NOME, ATIVO) VALUES (1, 'Brasil', 1)
INSERT INTO ESTADOS (COD_ESTADO, COD_PAIS, NOME, UF, ATIVO) VALUES (1, 1, 'Pernambuco', 'PE', 1)
INSERT INTO CIDADES (COD_CIDADE, COD_ESTADO, NOME, ATIVO) VALUES (1, 1, 'Recife', 1)
INSERT INTO BAIRROS (COD_BAIRRO, COD_CIDADE, NOME, ATIVO) VALUES (1, 1, 'Boa Viagem', 1), (2, 1, 'Casa Forte', 1), (3, 1, 'Pina', 1)
GO

CREATE TABLE CENTRAIS (
    COD_CENTRAL int NOT NULL PRIMARY KEY,
    NOME varchar(60) NULL,
    RAZAO_SOCIAL varchar(100) NULL,
    CNPJ varchar(25) NULL,
    IE varchar(25) NULL,
    ENDERECO varchar(100) NULL,
    NUMERAL varchar(10) NULL,
    COD_BAIRRO int NULL,
    TELEFONE varchar(11) NULL,
    LOGOTIPO image NULL,
    PADRAO bit NULL,
    ATIVO bit NULL,
    CNES varchar(7) NULL,
    INFO_GPS varchar(max) NULL
)
GO

CREATE TABLE REGIOES_LOCAIS (
    COD_REGIAO_LOCAL int NOT NULL PRIMARY KEY,
    COD_REGIAO int NULL,
    COD_BAIRRO int NULL
)
GO

-- History copies of a call moved by ManagerMigracaoChamadosWorker: read back through the same SELECTs
-- (TSTAMP included), keys copied from Producao (OBSERVACOES numbers its own rows: DBObservacao leaves COD_OBS out).
CREATE TABLE CHAMADOS (
    CICLICO int NULL,
    COD_BAIRRO int NULL,
    COD_CHAMADO int NOT NULL PRIMARY KEY,
    COD_CLIENTE varchar(255) NULL,
    COD_DESTINO int NULL,
    COD_ORIGEM int NULL,
    COD_SOLICITANTE int NULL,
    COD_TPOE int NULL,
    COD_USUARIO int NULL,
    DESCRICAO varchar(255) NULL,
    ENDERECO varchar(255) NULL,
    HORA_FIM datetime NULL,
    HORA_INICIO datetime NULL,
    idade int NULL,
    meses int NULL,
    MOTIVO int NULL,
    MOTIVO_REGISTRADO int NULL,
    NOME_CLIENTE varchar(255) NULL,
    NUMERAL varchar(255) NULL,
    paciente varchar(255) NULL,
    PERIODICIDADE int NULL,
    REFERENCIA varchar(255) NULL,
    RELACAO int NULL,
    SEXO varchar(255) NULL,
    SITUACAO int NULL,
    SOLICITANTE varchar(255) NULL,
    TELEFONE varchar(255) NULL,
    TEMPO_RECEPCAO real NULL,
    TEMPO_TOTAL real NULL,
    TIPO_CLIENTE int NULL,
    TIPO_TRANSPORTE int NULL,
    TSTAMP timestamp NOT NULL,
    VALOR float NULL,
    COD_SERVICO int NULL,
    GRAVIDADE int NULL
)
GO

CREATE TABLE LIGACOES (
    ASSINANTE varchar(255) NULL,
    CLASSIFICACAO int NULL,
    COD_BAIRRO int NULL,
    COD_CHAMADO int NULL,
    COD_LIGACAO int NOT NULL PRIMARY KEY,
    cod_usuario int NULL,
    ENDERECO varchar(255) NULL,
    HORA_CLASSIFICACAO datetime NULL,
    HORA_FIM datetime NULL,
    HORA_INICIO datetime NULL,
    NUMERAL varchar(255) NULL,
    PRV_CNN varchar(255) NULL,
    RAMAL varchar(255) NULL,
    SENTIDO int NULL,
    TELEFONE varchar(255) NULL,
    TEMPO_ESPERA real NULL,
    TSTAMP timestamp NOT NULL,
    COD_SERVICO int NULL
)
GO

CREATE TABLE PACIENTES (
    BANDEIRAS varchar(255) NULL,
    COD_CA int NULL,
    COD_CHAMADO int NULL,
    COD_CLIENTE varchar(255) NULL,
    COD_PACIENTE int NOT NULL PRIMARY KEY,
    IDADE int NULL,
    IDENT_IGNORADA bit NULL,
    MAE_NOME varchar(255) NULL,
    MESES int NULL,
    MUNICIPIO int NULL,
    NOME varchar(255) NULL,
    NOME_CLIENTE varchar(255) NULL,
    ordem int NULL,
    SEXO varchar(255) NULL,
    SITUACAO int NULL,
    TIPO_CLIENTE int NULL,
    CPF_CNPJ varchar(255) NULL,
    TSTAMP timestamp NOT NULL
)
GO

CREATE TABLE LOCAIS (
    COD_LOCAL int NOT NULL PRIMARY KEY,
    COD_CHAMADO int NULL,
    COD_HOSPITAL int NULL,
    APRESENTAR int NULL,
    COD_AMB int NULL,
    COD_BAIRRO int NULL,
    COD_SETUP int NULL,
    COD_TRANSP_AEREO int NULL,
    CONTATO varchar(255) NULL,
    CONTATO_FAMILIAR bit NULL,
    CRM_MEDICO varchar(255) NULL,
    CUSTO_AEREA real NULL,
    CUSTO_EQUIPE real NULL,
    DATAHORA datetime NULL,
    DATAHORA_PREVISTA datetime NULL,
    DATAHORA_SENHA_LEITO datetime NULL,
    ENDERECO varchar(255) NULL,
    ENDERECO_CONFIRMADO bit NULL,
    EQUIPES_RESERVADAS bit NULL,
    FAMILIAR varchar(255) NULL,
    FONE_AEREA varchar(255) NULL,
    FONE_CONTATO varchar(255) NULL,
    FONE_EQUIPE varchar(255) NULL,
    FONE_FAMILIAR varchar(255) NULL,
    FONE_MEDICO varchar(255) NULL,
    FONTE_ENDERECO int NULL,
    FONE_RESP_CONFIRMADO varchar(255) NULL,
    GPS_PRECISAO varchar(255) NULL,
    GPS_QUALIDADE real NULL,
    HORA_FIM datetime NULL,
    HORA_INICIO datetime NULL,
    LEITO varchar(255) NULL,
    LEITO_CONFIRMADO bit NULL,
    MEDICO varchar(255) NULL,
    NUMERAL varchar(255) NULL,
    ORIENTACOES varchar(255) NULL,
    REAGENDAVEL bit NULL,
    REFERENCIA varchar(255) NULL,
    RESP_CONFIRMADO varchar(255) NULL,
    RETORNAR int NULL,
    TSTAMP timestamp NOT NULL,
    UTILIZAR_AEREA bit NULL,
    UTILIZAR_EQUIPE bit NULL,
    GPS_SITUACAO int NULL,
    SENHA_LEITO_DESTINO varchar(255) NULL,
    INFO_GPS varchar(max) NULL
)
GO

CREATE TABLE OBSERVACOES (
    COD_CHAMADO int NULL,
    COD_OBS int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    COD_USUARIO int NULL,
    DATAHORA datetime NULL,
    OBS varchar(255) NULL,
    TIPO_OBSERVACAO int NULL,
    TSTAMP timestamp NOT NULL
)
GO

CREATE TABLE DECISOES (
    COD_DECISAO int NOT NULL PRIMARY KEY,
    COD_LIGACAO int NULL,
    TIPO_DECISAO int NULL,
    COD_EQUIPE int NULL,
    DECISAO int NULL,
    DATAHORA datetime NULL,
    DATAHORA_INICIO datetime NULL,
    COD_PACIENTE int NULL,
    GRAVIDADE int NULL,
    COD_INCIDENTE int NULL,
    COD_INCIDENTE_LOCAL int NULL,
    CIENTE_VIEWER datetime NULL,
    COD_CID10 int NULL,
    COD_CONSCIENCIA int NULL,
    COD_EXPOSICAO int NULL,
    COD_HOSPITAL_DESTINO int NULL,
    COD_LOCAL int NULL,
    COD_MOTIVO_TRANSPORTE int NULL,
    COD_MOTMREG int NULL,
    COD_PULSO int NULL,
    COD_TPTRAN int NULL,
    COD_TS int NULL,
    COD_USUARIO int NULL,
    COD_VIAS int NULL,
    CODIGO_ACIONAMENTO int NULL,
    DESCRICAO varchar(255) NULL,
    DESPACHO_RAPIDO bit NULL,
    MEDICALIZADO bit NULL,
    TEMPO_ACIONAMENTO real NULL,
    TEMPO_ATENDIMENTO_LOCAL real NULL,
    TEMPO_DECISAO real NULL,
    TEMPO_DESLOCAMENTO real NULL,
    TEMPO_PARTIDA real NULL,
    TEMPO_RESPOSTA real NULL,
    TEXTO_TS_CID varchar(255) NULL,
    ATIVAR_SAPH_PCR bit NULL,
    EM_VAGA_ZERO bit NULL,
    TSTAMP timestamp NOT NULL
)
GO

CREATE TABLE TRANSPORTES_INFORMACOES (
    COD_CHAMADO int NOT NULL PRIMARY KEY,
    DATAHORA datetime NULL
)
GO

-- App calls that never became a call (BOAPPLigacaoCompletada.MigraLigacoesCompletadasSemChamado), key copied.
CREATE TABLE APP_LIGACOES_COMPLETADAS (
    COD_APP_LIGACAO_COMPLETADA int NOT NULL PRIMARY KEY,
    COD_LIGACAO int NULL,
    NOME varchar(255) NULL,
    SEXO varchar(255) NULL,
    DATA_NASCIMENTO datetime NULL,
    CIDADE varchar(255) NULL,
    BAIRRO varchar(255) NULL,
    LOGRADOURO varchar(255) NULL,
    NUMERO varchar(255) NULL,
    COMPLEMENTO varchar(255) NULL,
    REFERENCIA varchar(255) NULL,
    LATITUDE float NULL,
    LONGITUDE float NULL,
    QUEIXA varchar(255) NULL,
    DATAHORA_INSERCAO datetime NULL,
    FCM_REGISTRATION varchar(255) NULL,
    IDENTIFICADOR varchar(255) NULL,
    LATITUDE_APP float NULL,
    LONGITUDE_APP float NULL,
    OUTRA_PESSOA bit NULL,
    SISTEMA int NULL,
    TELEFONE1 varchar(255) NULL,
    TELEFONE2 varchar(255) NULL,
    ENDERECO_IP varchar(255) NULL,
    UF varchar(255) NULL
)
GO

-- History copy of the consent terms (DBTermoBoletim writes it with the Producao key).
CREATE TABLE TERMOS_BOLETIM (
    COD_TERMO_BOLETIM int NOT NULL PRIMARY KEY,
    NOME varchar(255) NULL,
    ATIVO bit NULL,
    TEXTO varchar(255) NULL
)
GO

-- History copy of the outsourced providers (DBTerceirizada writes it with the Producao key).
CREATE TABLE TERCEIRIZADAS (
    COD_TERCEIRIZADA int NOT NULL PRIMARY KEY,
    NOME varchar(255) NULL,
    ATIVO bit NULL
)
GO

-- SOS panic calls that never became a call (BOSOSLigacaoCompletada.MigraSOSLigacoesCompletadasSemChamado).
CREATE TABLE SOS_LIGACOES_COMPLETADAS (
    BAIRRO varchar(255) NULL,
    CARTEIRA varchar(255) NULL,
    CIDADE varchar(255) NULL,
    COD_LIGACAO int NULL,
    COD_SOS_LIGACAO_COMPLETADA int NOT NULL PRIMARY KEY,
    COMPLEMENTO varchar(255) NULL,
    CONVENIO varchar(255) NULL,
    CPF varchar(255) NULL,
    DATA_NASCIMENTO datetime NULL,
    DATAHORA datetime NULL,
    ENDERECO_IP varchar(255) NULL,
    FCM_REGISTRATION varchar(255) NULL,
    IDENTIFICADOR varchar(255) NULL,
    LATITUDE float NULL,
    LATITUDE_APP float NULL,
    LOGRADOURO varchar(255) NULL,
    LONGITUDE float NULL,
    LONGITUDE_APP float NULL,
    NOME varchar(255) NULL,
    NUMERAL varchar(255) NULL,
    OUTRA_PESSOA bit NULL,
    QUEIXA varchar(255) NULL,
    REFERENCIA varchar(255) NULL,
    SEXO varchar(255) NULL,
    SISTEMA int NULL,
    TELEFONE1 varchar(255) NULL,
    TELEFONE2 varchar(255) NULL,
    UF varchar(255) NULL
)
GO
