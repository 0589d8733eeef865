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

CREATE TABLE SERVICOS_APOIO (
    COD_SERVICO int NOT NULL PRIMARY KEY,
    NOME varchar(60) NULL,
    ATIVO bit NULL,
    COD_BAIRRO int NULL,
    ENDERECO varchar(100) NULL,
    NUMERAL varchar(10) NULL,
    REFERENCIA varchar(100) NULL,
    TELEFONE varchar(20) NULL,
    MOTIVOS_CH_PERMITIDOS varchar(50) NULL,
    IGNORAR_VINCULOS_CIDADES bit NULL,
    LOGOTIPO image NULL,
    COR_R int NULL,
    COR_G int NULL,
    COR_B int NULL,
    TELEFONE_ATENDIMENTO varchar(20) NULL
)
GO



CREATE TABLE USUARIOS (
    COD_USUARIO int NOT NULL PRIMARY KEY,
    COD_PESSOA int NULL,
    LOGIN varchar(30) NULL,
    SENHA varchar(100) NULL,
    ATIVO bit NULL
)
GO

CREATE TABLE TIPOS_EQUIPES (
    COD_TIPO_EQUIPE int NOT NULL PRIMARY KEY,
    NOME varchar(50) NULL,
    AMBULATORIAL bit NULL,
    APOIO bit NULL,
    ATIVO bit NULL,
    MEDICALIZADA bit NULL,
    PCNES varchar(20) NULL
)
GO

CREATE TABLE BASES (
    COD_BASE int NOT NULL PRIMARY KEY,
    NOME varchar(50) NULL,
    COD_BAIRRO int NULL,
    COD_REGIAO int NULL,
    ENDERECO varchar(100) NULL,
    NUMERAL varchar(10) NULL,
    INFO_GPS varchar(max) NULL,
    ATIVO bit NULL
)
GO

CREATE TABLE VEICULOS (
    COD_VEICULO int NOT NULL PRIMARY KEY,
    PLACA varchar(10) NULL,
    TIPO varchar(1) NULL,
    ANO int NULL,
    COD_CENTRAL int NULL,
    COD_CIDADE int NULL,
    COD_TIPO_VEICULO int NULL,
    MARCA varchar(30) NULL,
    MODELO varchar(30) NULL,
    GPS_ID varchar(50) NULL,
    GPS_IP varchar(50) NULL,
    ATIVO bit NULL,
    ODOMETRO int NULL,
    LIMITE_ODOMETRO int NULL
)
GO

CREATE TABLE EQUIPES (
    COD_EQUIPE int NOT NULL PRIMARY KEY,
    NOME varchar(50) NULL,
    CELLPHONE varchar(20) NULL,
    COD_BASE int NULL,
    COD_CENTRAL int NULL,
    COD_TIPO_EQUIPE int NULL,
    COD_VEICULO int NULL,
    COD_SERVICO_APOIO int NULL,
    FCM_REGISTRATION_ID varchar(500) NULL,
    GCM_REGISTRATION_ID varchar(500) NULL,
    MISSION_ID int NULL,
    SITUACAO int NULL,
    URL varchar(200) NULL,
    GPS_ID varchar(50) NULL,
    GPS_IP varchar(50) NULL,
    CNES varchar(7) NULL,
    SAPHMOVEL_SISTEMA int NULL
)
GO

CREATE TABLE TIPOS_SOCORRO (
    COD_TS int NOT NULL PRIMARY KEY,
    COD_PAI int NULL,
    DESCRICAO varchar(100) NULL,
    SELECIONAR_REG_LOCAL bit NULL,
    SELECIONAR_REG_TELEFONE bit NULL,
    VISUALIZAR_REG_LOCAL bit NULL,
    VISUALIZAR_REG_TELEFONE bit NULL,
    PCNES varchar(20) NULL
)
GO

CREATE TABLE SOLICITANTES (
    COD_SOLICITANTE int NOT NULL PRIMARY KEY,
    NOME varchar(100) NULL,
    COD_BAIRRO int NULL,
    ENDERECO varchar(100) NULL,
    NUMERAL varchar(10) NULL,
    REFERENCIA varchar(100) NULL,
    TRANSPORTE bit NULL,
    ATIVO bit NULL,
    SEM_RESTRICAO_DE_TIPO_DE_CLIENTE bit NULL
)
GO
