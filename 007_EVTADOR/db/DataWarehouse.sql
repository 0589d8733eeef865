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

CREATE TABLE QUESTOES_GRUPOS (
    COD_QUESTAO_GRUPO int NOT NULL PRIMARY KEY,
    NOME varchar(100) NULL,
    ORDEM int NULL,
    ATIVO bit NULL,
    CID10_1 bit NULL,
    CID10_2 bit NULL,
    TIPO_SOCORRO_1 bit NULL,
    TIPO_SOCORRO_2 bit NULL,
    DECISOES varchar(500) NULL,
    MOTIVOS varchar(500) NULL,
    SEXO varchar(10) NULL,
    TIPOS_AVALIACOES varchar(500) NULL
)
GO

CREATE TABLE QUESTOES (
    COD_QUESTAO int NOT NULL PRIMARY KEY,
    COD_QUESTAO_GRUPO int NULL,
    NOME varchar(50) NULL,
    ORDEM int NULL,
    TIPO int NULL,
    ATIVO bit NULL,
    EXIBIR_LABEL bit NULL,
    IMPRIME_BOLETIM bit NULL,
    OBRIGATORIO bit NULL,
    MAIOR_VALOR decimal(18,4) NULL,
    MENOR_VALOR decimal(18,4) NULL,
    NAO_OBRIGATORIO bit NULL,
    NAO_TITULO varchar(50) NULL,
    SIM_OBRIGATORIO bit NULL,
    SIM_TITULO varchar(50) NULL,
    VALORES_ACEITOS varchar(1000) NULL
)
GO

CREATE TABLE QUESTIONARIOS (
    COD_QUESTIONARIO int NOT NULL PRIMARY KEY,
    NOME varchar(30) NULL,
    TIPO int NULL,
    ORDEM int NULL,
    ATIVO bit NULL,
    FUNCAO int NULL,
    PESO_GRAVIDADE int NULL
)
GO

CREATE TABLE QUESTOES_RECEPCAO (
    COD_QUESTAO_RECEPCAO int NOT NULL PRIMARY KEY,
    NOME varchar(255) NULL,
    ORDEM int NULL,
    ATIVO bit NULL,
    MOTIVOS_CH_EXIBIR varchar(8) NULL
)
GO

CREATE TABLE RESPOSTAS_RECEPCAO (
    COD_RESPOSTA_RECEPCAO int NOT NULL PRIMARY KEY,
    COD_QUESTAO_RECEPCAO int NULL,
    NOME varchar(255) NULL,
    ORDEM int NULL,
    PESO int NULL,
    ATIVO bit NULL
)
GO
