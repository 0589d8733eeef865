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
    COD_SINGULAR int NULL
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

-- The neighbourhoods that the example program (example/Exemplo) lists: a host finds its catalogue in the
-- database. Fresh tables number them from 1; DataWarehouse.sql holds their history copies with those keys.
INSERT INTO PAISES (NOME, ATIVO) VALUES ('Brasil', 1)
INSERT INTO ESTADOS (COD_PAIS, NOME, UF, ATIVO) VALUES (1, 'Pernambuco', 'PE', 1)
INSERT INTO CIDADES (COD_ESTADO, NOME, ATIVO) VALUES (1, 'Recife', 1)
INSERT INTO BAIRROS (COD_CIDADE, NOME, ATIVO) VALUES (1, 'Boa Viagem', 1), (1, 'Casa Forte', 1), (1, 'Pina', 1)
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
