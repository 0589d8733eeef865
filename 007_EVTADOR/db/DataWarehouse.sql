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

CREATE TABLE USUARIOS (
    COD_USUARIO int NOT NULL PRIMARY KEY,
    COD_PESSOA int NULL,
    LOGIN varchar(100) NULL,
    SENHA varchar(400) NULL,
    ATIVO bit NULL
)
GO

CREATE TABLE LIGACOES (
    COD_LIGACAO int NOT NULL PRIMARY KEY,
    COD_CHAMADO int NULL,
    CLASSIFICACAO int NULL,
    HORA_INICIO datetime NULL,
    SENTIDO int NULL,
    TELEFONE varchar(20) NULL,
    COD_SERVICO int NULL
)
GO
